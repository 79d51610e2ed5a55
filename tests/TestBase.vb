Imports System.IO
Imports DocumentFormat.OpenXml.Packaging

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Fixtures, a scratch folder for each test, and the caller's side of the library: open a
''' template into a copy, and a response object that takes BinaryWrite.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Protected ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "dorneren-" & Guid.NewGuid().ToString("N"))

    Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Protected Shared Function Fixture(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fixtures", name)
    End Function

    Protected Function NewPath(extension As String) As String
        Return Path.Combine(folder, Guid.NewGuid().ToString("N") & "." & extension)
    End Function

    ''' <summary>
    ''' Opens the Word template into a new download copy.
    ''' </summary>
    Protected Function OpenWord(ByRef target As String, Optional fixtureName As String = "template.docx") As ProcessingWord
        Dim word As New ProcessingWord()
        target = NewPath("docx")
        If word.OpenDocument(Fixture(fixtureName), target) <> "" Then Throw New InvalidOperationException("template not opened")
        Return word
    End Function

    ''' <summary>
    ''' Saves, closes and reads the saved copy back.
    ''' </summary>
    Protected Shared Function SaveAndReopen(word As ProcessingWord, target As String) As WordprocessingDocument
        word.SaveDocument()
        word.CloseDocument()
        Return WordprocessingDocument.Open(target, False)
    End Function

    Protected Function OpenExcel(ByRef target As String, Optional fixtureName As String = "template.xlsx") As ProcessingExcel
        Dim excel As New ProcessingExcel()
        target = NewPath("xlsx")
        If excel.OpenDocument(Fixture(fixtureName), target, "") <> "" Then Throw New InvalidOperationException("template not opened")
        Return excel
    End Function

    Protected Shared Function SaveAndReopen(excel As ProcessingExcel, target As String) As SpreadsheetDocument
        excel.SaveDocument()
        excel.CloseDocument()
        Return SpreadsheetDocument.Open(target, False)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' What an ASP page's Response is to the library: an object with BinaryWrite.
    ''' </summary>
    Public Class FakeResponse
        Public written As Byte()

        Public Sub BinaryWrite(parBytes As Byte())
            written = parBytes
        End Sub
    End Class

End Class
