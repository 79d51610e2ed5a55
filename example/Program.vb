Imports System.IO

''' <summary>
''' Does what a COM client (a page's script, an Office macro) does: creates the classes by ProgId,
''' late bound, fills the Word template's bookmarks from Name=Value arguments and prints it as
''' HTML, then writes a few cells and a row into the Excel template.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Example.exe OUTPUT_FOLDER [Bookmark=Value ...]")
            Return 2
        End If
        Dim templates As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(args(0))
        Dim docxPath As String = Path.Combine(args(0), "filled.docx")
        Dim xlsxPath As String = Path.Combine(args(0), "filled.xlsx")

        Dim word As Object = CreateObject("DorneRen.ProcessingWord")
        Dim result As String = word.OpenDocument(Path.Combine(templates, "template.docx"), docxPath)
        If result <> "" Then
            Console.Error.WriteLine("Word: " & result)
            Return 1
        End If
        Dim bookmarks As Object = word.GetBookmarksListObject()
        For Each pair As String In args.Skip(1)
            Dim parts As String() = pair.Split({"="c}, 2)
            Dim inserted As String = bookmarks.InsertBookmarkText(parts(1), parts(0))
            If inserted <> "" Then Console.Error.WriteLine(parts(0) & ": " & inserted)
        Next
        Console.WriteLine(word.GetDocumentAsHTML())
        word.SaveDocument()
        word.CloseDocument()

        Dim excel As Object = CreateObject("DorneRen.ProcessingExcel")
        Dim errorDescription As String = ""
        result = excel.OpenDocument(Path.Combine(templates, "template.xlsx"), xlsxPath, errorDescription)
        If result <> "" Then
            Console.Error.WriteLine("Excel: " & result)
            Return 1
        End If
        Dim sheet As Object = excel.GetWorkSheetObjectByName("Data", errorDescription)
        sheet.InsertRows(5, 1)
        sheet.GetCellObjectByRef("A5").InsertText("West")
        sheet.GetCellObjectByRef("B5").InsertInteger(40)
        sheet.GetCellObjectByRef("C1").InsertText("Printed " & Date.Today.ToString("yyyy-MM-dd"))
        excel.SaveDocument()
        excel.CloseDocument()

        Console.WriteLine("Wrote " & docxPath & " and " & xlsxPath)
        Return 0
    End Function

End Module
