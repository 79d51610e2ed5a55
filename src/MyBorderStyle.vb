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

End Class
