''' <summary>
''' Groups error message texts as Shared String fields in a nested FunctionErrors structure, read as
''' Errors.FunctionErrors.NAME without any instance. Each filled text starts with a numeric code
''' from 000 to 009, followed by a short description of the failure, such as a missing paragraph,
''' file or bookmark. Since the fields are Shared but not ReadOnly, code anywhere can reassign them
''' at run time.
''' </summary>
Public Class Errors
    Public Structure FunctionErrors
        Public Shared ERR_000_EXCEPTION As String = "000 Exception in function"
        Public Shared ERR_001_NOT_FOUND As String = "001 Paragraph not found"
        Public Shared ERR_002_ALREADY_ADDED As String = "002 Paragraph with new id has already been added"
        Public Shared ERR_003_EMPTY_PARAMETERS As String = "003 Required parameters are empty"
        Public Shared ERR_004_XML_PARSE_ERROR As String = "004 XML parsing error"
        Public Shared ERR_005_HTML_PARSE_ERROR As String = "005 HTML parsing error"
        Public Shared ERR_006_CANNOT_CREATE_FILE As String = "006 Can't create file"
        Public Shared ERR_007_FILE_NOT_FOUND As String = "007 File not found"
        Public Shared ERR_008_BOOKMARKS_NOT_FOUND As String = "008 Bookmarks not found"
        Public Shared ERR_009_BOOKMARK_NOT_FOUND As String = "009 Bookmark not found"
        Public Shared ERR_0010_ As String = ""
    End Structure
End Class
