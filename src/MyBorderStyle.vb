''' <summary>
''' <para>
''' Summary:
'''     Represents the border style attributes of an element.
''' </para>
''' </summary>
Public Class MyBorderStyle
    'Top
    '''<summary>
    '''    The style for the top border of an element.
    '''    CSS attribute. Consists of style, width, and color. (CSS default is medium)
    '''</summary>
    Public top As String = ""
    '''<summary>
    '''    The style for the bottom border of an element.
    '''    CSS attribute. Consists of style, width, and color. (CSS default is medium)
    '''</summary>
    Public bottom As String = ""
    '''<summary>
    '''    The style for the left border of an element.
    '''    CSS attribute. Consists of style, width, and color. (CSS default is medium)
    '''</summary>
    Public left As String = ""
    '''<summary>
    '''    The style for the right border of an element.
    '''    CSS attribute. Consists of style, width, and color. (CSS default is medium)
    '''</summary>
    Public right As String = ""

    ''' <summary>
    ''' Create a new border originating from nothing.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

    End Sub

    ''' <summary>
    ''' Create a new border based on a parent. This allows for a child to fall back on parent values.
    ''' </summary>
    ''' <param name="parParent">The parent border style to copy to this child border style.</param>
    Sub New(ByRef parParent As MyBorderStyle)
        ' Strings are immutable, so changing this child's borders later never alters the parent's
        ' values.
        Me.top = parParent.top
        Me.bottom = parParent.bottom
        Me.left = parParent.left
        Me.right = parParent.right
    End Sub

    ''' <summary>
    ''' Get the border as CSS text to insert directly into HTML.
    ''' </summary>
    ''' <returns>CSS text if attributes' values are filled in, else "".</returns>
    ''' <remarks>Only adds attributes and values that are filled in.</remarks>
    Public Function GetAsCSSText() As String
        Dim myCSSText As String = ""

        ' The top declaration has no leading space and each later one starts with a space; the
        ' Trim below removes the space left when top is empty.
        If Not (Me.top = "") Then
            myCSSText &= "border-top: " & Me.top & ";"
        End If
        If Not (Me.bottom = "") Then
            myCSSText &= " border-bottom: " & Me.bottom & ";"
        End If
        If Not (Me.left = "") Then
            myCSSText &= " border-left: " & Me.left & ";"
        End If
        If Not (Me.right = "") Then
            myCSSText &= " border-right: " & Me.right & ";"
        End If

        ' Example: with only bottom set to "1px solid black", the text " border-bottom: 1px solid
        ' black;" becomes "border-bottom: 1px solid black;". With all four empty the result is "".
        myCSSText = myCSSText.Trim

        Return myCSSText
    End Function

    ''' <summary>
    ''' Set empty values from parent. Fall back mechanism if you will.
    ''' </summary>
    ''' <param name="parent">The parent border to copy from, if borders are available.</param>
    Public Sub SetEmptyValuesFromParent(ByVal parent As MyBorderStyle)
        ' Only an exact "" counts as missing, so a whitespace value is kept. If the parent's side
        ' is also "", this side stays "". The parent must not be Nothing.
        If Me.top = "" Then Me.top = parent.top
        If Me.bottom = "" Then Me.bottom = parent.bottom
        If Me.left = "" Then Me.left = parent.left
        If Me.right = "" Then Me.right = parent.right
    End Sub

    ''' <summary>
    ''' Set one side from a Word border element (top, bottom, left or right) as a CSS border value:
    ''' width from w:sz (eighths of a point), style from w:val and colour from w:color. Other
    ''' elements are ignored.
    ''' </summary>
    Public Sub SetFromOpenXMLElement(ByVal parElement As DocumentFormat.OpenXml.OpenXmlElement)
        Dim border As DocumentFormat.OpenXml.Wordprocessing.BorderType = TryCast(parElement, DocumentFormat.OpenXml.Wordprocessing.BorderType)
        If border Is Nothing Then Exit Sub

        Dim borderStyle As String = "solid"
        If border.Val IsNot Nothing Then
            Select Case border.Val.Value
                Case DocumentFormat.OpenXml.Wordprocessing.BorderValues.Nil, DocumentFormat.OpenXml.Wordprocessing.BorderValues.None
                    borderStyle = "none"
                Case DocumentFormat.OpenXml.Wordprocessing.BorderValues.Double
                    borderStyle = "double"
                Case DocumentFormat.OpenXml.Wordprocessing.BorderValues.Dotted
                    borderStyle = "dotted"
                Case DocumentFormat.OpenXml.Wordprocessing.BorderValues.Dashed
                    borderStyle = "dashed"
            End Select
        End If

        Dim value As String = borderStyle
        If borderStyle <> "none" Then
            If border.Size IsNot Nothing Then
                value = (border.Size.Value / 8).ToString(System.Globalization.CultureInfo.InvariantCulture) & "pt " & value
            End If
            If border.Color IsNot Nothing Then
                If border.Color.Value.ToLower = "auto" Then
                    value &= " black"
                Else
                    value &= " #" & border.Color.Value
                End If
            End If
        End If

        If TypeOf border Is DocumentFormat.OpenXml.Wordprocessing.TopBorder Then
            Me.top = value
        ElseIf TypeOf border Is DocumentFormat.OpenXml.Wordprocessing.BottomBorder Then
            Me.bottom = value
        ElseIf TypeOf border Is DocumentFormat.OpenXml.Wordprocessing.LeftBorder Then
            Me.left = value
        ElseIf TypeOf border Is DocumentFormat.OpenXml.Wordprocessing.RightBorder Then
            Me.right = value
        End If
    End Sub

End Class
