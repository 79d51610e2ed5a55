' Gives managed code late-bound access to an MSHTML document and its elements. A document cast to
' HTMLDocument reaches write and clear through IHTMLDocument2, and getElementsByTagName through
' IHTMLDocument3. The returned collection is walked by index or For Each. Each item is cast to
' IHTMLElement, whose style yields an IHTMLStyle for reading font, color, alignment and padding.
Imports DorneRen
Imports System.Runtime.InteropServices
Imports System.Collections
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing


Namespace Global.mshtml

''' <summary>
''' The Guid must match the COM interface ID, or casting a live MSHTML object to this interface
''' fails. The interfaces here declare only the members the project calls, so each one is bound
''' through IDispatch by its DispId, never by its place in the interface's table.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), System.Reflection.DefaultMember("item"), Guid("3050F21F-98B5-11CF-BB82-00AA00BDCE0B")> _
Public Interface IHTMLElementCollection
    Inherits System.Collections.IEnumerable

    <DispId(1500)> Property length() As System.Int32

    ''' <summary>
    ''' The custom marshaler wraps the COM enumerator as a .NET IEnumerator, which is what lets For
    ''' Each run over the collection.
    ''' </summary>
    <DispId(-4)> Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=1.0.3300.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
    ''' <summary>
    ''' Both arguments travel as VARIANTs, so either may be a name or a numeric index; callers must
    ''' cast the returned IDispatch object to IHTMLElement.
    ''' </summary>
    <DispId(0)> Function item(<[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal name As Object = Nothing, <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal index As Object = Nothing) As <MarshalAs(UnmanagedType.IDispatch)> Object
 

End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("3050F25E-98B5-11CF-BB82-00AA00BDCE0B")> _
Public Interface IHTMLStyle

    <DispId(-2147413094)> Property fontFamily() As String
    <DispId(-2147413088)> Property fontStyle() As String


    <DispId(-2147413085)> Property fontWeight() As String
    ''' <summary>
    ''' Typed Object because these values marshal as VARIANTs and may arrive as strings or numbers,
    ''' so callers must convert them before use.
    ''' </summary>
    <DispId(-2147413093)> Property fontSize() As <MarshalAs(UnmanagedType.Struct)> Object
    <DispId(-2147413110)> Property color() As <MarshalAs(UnmanagedType.Struct)> Object
    ' Summary:
    '     Retrieves or sets the text-decoration attribute of the object.
    <DispId(-2147413077)> Property textDecoration() As String
    <DispId(-2147418040)> Property textAlign() As String

    <DispId(-2147413100)> Property paddingTop() As <MarshalAs(UnmanagedType.Struct)> Object

    <DispId(-2147413098)> Property paddingBottom() As <MarshalAs(UnmanagedType.Struct)> Object

    <DispId(-2147413013)> Property cssText() As String
 
End Interface
 
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("3050F485-98B5-11CF-BB82-00AA00BDCE0B")> _
Public Interface IHTMLDocument3

    <DispId(&H43F)> Function getElementsByTagName(<MarshalAs(UnmanagedType.BStr), [In]> ByVal v As String) As <MarshalAs(UnmanagedType.Interface)> IHTMLElementCollection
     
End Interface

<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("3050F1FF-98B5-11CF-BB82-00AA00BDCE0B")> _
Public Interface IHTMLElement
  
    <DispId(-2147417110)> Property id() As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(-2147417108)> ReadOnly Property tagName() As String
    <DispId(-2147418038)> ReadOnly Property style() As <MarshalAs(UnmanagedType.Interface)> IHTMLStyle
    <DispId(-2147417085)> Property innerText() As String
    ''' <summary>
    ''' Comes back as plain IDispatch and must be cast to IHTMLElementCollection before use.
    ''' </summary>
    <DispId(-2147417074)> ReadOnly Property all() As <MarshalAs(UnmanagedType.IDispatch)> Object

     
     
End Interface


<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("332C4425-26CB-11D0-B483-00C04FD90119")> _
Public Interface IHTMLDocument2
    Inherits IHTMLDocument

    <DispId(&H41E)> Sub write(<[In]> ByVal ParamArray psarray As Object())
    <DispId(&H422)> Sub clear()
  
End Interface

''' <summary>
''' Declares no members; it exists only as the base of IHTMLDocument2.
''' </summary>
<ComImport, Guid("626FC520-A41E-11CF-A731-00A0C9082637")> _
Public Interface IHTMLDocument
End Interface

''' <summary>
''' Joins both document interfaces, so one cast of the live document reaches write, clear and
''' getElementsByTagName.
''' </summary>
<ComImport, Guid("3050F55F-98B5-11CF-BB82-00AA00BDCE0B")> _
Public Interface HTMLDocument
    Inherits IHTMLDocument2, IHTMLDocument3
End Interface
End Namespace
