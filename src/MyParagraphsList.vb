' Indexes every Word paragraph in the main document part by its paragraph id, for lookup by id or
' by position and for a flat export of ids, texts and XML. The constructor does all the work. It
' wraps each paragraph and gives it a new id when it has none or when its id already appeared
' earlier. It records the paragraph here and in the DocumentEnvironment's shared paragraphsMap,
' then saves the root element once if any id changed. The other methods only read the dictionary
' built there.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml

Public Class MyParagraphsList

    Private docEnvironment As DocumentEnvironment

    'Связывающий словарь pargraph id -> paragraph object
    Private paragraphs As IDictionary(Of String, MyParagraph)

    Public Sub New(ByRef parEnvironment As DocumentEnvironment)
        docEnvironment = parEnvironment

        ProcessingWord.Log("* method MyParagraphList.New")

        ' Exceptions are only logged, so the list may hold just the paragraphs processed before a
        ' failure.
        Try

            Dim isDocumentChanged As Boolean = False

            paragraphs = New Dictionary(Of String, MyParagraph)()

            For Each wordParagraph As Paragraph In docEnvironment.document.MainDocumentPart.RootElement.Descendants(Of Paragraph)()
                Dim currentParagraph As MyParagraph = New MyParagraph(docEnvironment, wordParagraph, False)

                If Not currentParagraph.IsParagraphIdSet() Then
                    currentParagraph.GenerateNewId()
                    isDocumentChanged = True
                End If

                ' The first paragraph with an id keeps it, and later copies get a new one. When
                ' IsControlled is true the copy goes through GenerateNewCloneId with the old id,
                ' otherwise through GenerateNewId.
                If paragraphs.ContainsKey(currentParagraph.paragraph.ParagraphId.ToString()) Then

                    ProcessingWord.Log("Find clode id:" + currentParagraph.paragraph.ParagraphId.ToString())

                    If currentParagraph.IsControlled() Then
                        currentParagraph.GenerateNewCloneId(currentParagraph.paragraph.ParagraphId.ToString())
                        isDocumentChanged = True
                    Else
                        currentParagraph.GenerateNewId()
                        isDocumentChanged = True
                    End If
                End If

                ' The key is re-read after any regeneration, and Add requires it to be new; a key
                ' that still collides throws and ends the loop through the Catch.
                paragraphs.Add(currentParagraph.paragraph.ParagraphId.ToString(), currentParagraph)
                ' Indexer assignment replaces any existing entry for this id in the shared map
                ' rather than rejecting it.
                docEnvironment.paragraphsMap(currentParagraph.paragraph.ParagraphId.ToString()) = currentParagraph.paragraph
            Next

            ' One save after the loop writes all regenerated ids, and an unchanged document is not
            ' saved.
            If (isDocumentChanged) Then
                ProcessingWord.Log("saving document...")
                docEnvironment.document.MainDocumentPart.RootElement.Save()
                ProcessingWord.Log("document save: OK")
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyParagraphList.New exception: " + ex.Message)
        End Try
    End Sub

    'Получить список id параграфов
    Public Function GetParagraphList(ByRef parListIDs As String, ByRef parListTexts As String, ByRef parListXMLs As String, ByVal parSep As String) As String
        ' The return value is only a status, empty on success or the exception code; the data
        ' comes back through the three ByRef strings.
        Dim result As String = ""

        Try
            Dim parID As String
            For Each parID In paragraphs.Keys

                ' A separator goes before each entry once parListIDs is non-empty, so ids a and b
                ' with ";" give "a;b", and the three strings stay aligned.
                If parListIDs <> "" Then
                    parListIDs = parListIDs + parSep
                    parListTexts = parListTexts + parSep
                    parListXMLs = parListXMLs + parSep
                End If

                Dim currentParagraph As MyParagraph = paragraphs(parID)
                parListIDs = parListIDs + currentParagraph.GetId()
                parListTexts = parListTexts + currentParagraph.GetAsText()
                parListXMLs = parListXMLs + currentParagraph.GetAsXML()
            Next
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("MyParagraphsList.GetParagraphList exception: " + ex.Message)
        End Try

        Return result
    End Function

    Public Function Count() As Integer
        Return paragraphs.Count
    End Function

    Public Function GetParagraphObjectByPosition(ByVal parPosition As Integer) As MyParagraph
        Dim result As MyParagraph = Nothing

        Try
            ' Valid positions run from 0 to Count minus 1; any other position gives Nothing.
            ' Positions follow the dictionary's enumeration order.
            If parPosition >= 0 And parPosition < Count() Then
                result = paragraphs.ElementAt(parPosition).Value
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyParagraphList.GetParagraphObjectByPosition exception: " + ex.Message)
        End Try

        Return result
    End Function

    Public Function GetParagraphObject(ByVal parParID As String) As MyParagraph
        Dim result As MyParagraph = Nothing

        Try
            If paragraphs.ContainsKey(parParID) Then
                result = paragraphs(parParID)
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyParagraphList.GetParagraphObject exception: " + ex.Message)
        End Try

        Return result
    End Function

End Class
