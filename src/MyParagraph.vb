' Wraps one WordprocessingML paragraph of an Open XML document held in a DocumentEnvironment, so
' it can be read as text, HTML or XML and changed, inserted or deleted in place. Each constructor
' binds the paragraph and calls GetProperties, which fills the CSS style and the numbering id and
' level that GetAsHTML and IsNumbering use. Most edits follow one pattern: check for a missing
' paragraph, rebuild the direct runs, then let OptimizeParagraphText merge neighbouring runs that
' share formatting. New paragraph ids come from GenerateNewId and GenerateNewCloneId, which test
' candidates with IsExist against the main document part and advance the counter shared through
' the environment. Public methods log exceptions instead of throwing and report failure as an
' error code string, where an empty string means success.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports System.IO

Partial Public Class MyParagraph

    ''' <summary>
    ''' Shared document context: the open package, settings holding the controlled-id prefixes, the
    ''' paragraph map, the numbering registry and the last used id counter that GenerateNewId
    ''' advances.
    ''' </summary>
    Private environment As DocumentEnvironment
    ''' <summary>
    ''' The wrapped element. It stays Nothing when a constructor finds no match, and most public
    ''' methods then return ERR_001 or an empty result; IsParagraphIdSet has no such check and needs
    ''' it set.
    ''' </summary>
    Public paragraph As Paragraph = Nothing
    ''' <summary>
    ''' CSS-ready style built by GetProperties, first from the linked paragraph style and then from
    ''' the direct properties; GetAsHTML reads it.
    ''' </summary>
    Private paragraphStyle As MyTextStyle
    ''' <summary>
    ''' -1 means no numbering, and IsNumbering tests only this value, so any numId read from the
    ''' style or the direct properties counts as numbering.
    ''' </summary>
    Private numberingId As Integer = -1
    ''' <summary>
    ''' List level used to ask the numbering registry for the prefix; it stays 0 when neither the
    ''' style nor the paragraph gives an ilvl.
    ''' </summary>
    Private numberingLevel As Integer = 0
    ''' <summary>
    ''' Set only by the first constructor; GetAsHTML passes it to each run and hyperlink wrapper,
    ''' and IsReadOnly returns it.
    ''' </summary>
    Private isInHeader As Boolean = False

    ''' <summary>
    ''' Wraps an element the caller already holds. If GetProperties or anything before it throws,
    ''' the exception is logged and the object keeps whatever fields were set up to that point.
    ''' </summary>
    Sub New(ByRef parEnviroment As DocumentEnvironment, ByRef parParagraph As Paragraph, Optional parIsInHeader As Boolean = False)
        Try
            environment = parEnviroment
            paragraph = parParagraph
            Log("create paragraph:")
            isInHeader = parIsInHeader
            GetProperties()
        Catch ex As Exception
            Log("MyParagraph.New(enviroment, parParagraph, parIsInHeader) Exception:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the paragraph by its paraId. With source type "document" it searches the body of the
    ''' main document part; any other source type reads environment.paragraphsMap, which the caller
    ''' fills.
    ''' </summary>
    Sub New(ByRef parEnviroment As DocumentEnvironment, ByVal parParagraphId As String, Optional parSourceType As String = "document")
        Try
            environment = parEnviroment
            ' Lookup in the document body ignores case and paragraphs without an ID, while the
            ' paragraph map needs an exact key. When nothing matches, paragraph stays Nothing and
            ' the other methods return ERR_001 or an empty result.
            If parSourceType.ToLower = "document" Then
                ' Descendants searches the whole body, including paragraphs inside tables, and the
                ' first match wins if an id occurs more than once.
                paragraph = (From par In environment.document.MainDocumentPart.RootElement.Descendants(Of Paragraph)
                             Where par.ParagraphId IsNot Nothing AndAlso par.ParagraphId.ToString.ToUpper = parParagraphId.ToUpper).First
            Else
                If environment.paragraphsMap.ContainsKey(parParagraphId) Then
                    paragraph = environment.paragraphsMap(parParagraphId)
                    Me.GetProperties()
                End If

            End If

            ' Runs for both branches. When the paragraph is Nothing, GetProperties fails on its
            ' own ParagraphProperties read and logs it, leaving an empty paragraphStyle and
            ' numberingId at -1.
            Me.GetProperties()

        Catch ex As Exception
            Log("MyParagraph.New(enviroment, parParagraphId) Exception:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Needs paragraph to be set. An id that is present but equal to the HexBinaryValue built from
    ''' "0" counts as unset.
    ''' </summary>
    Public Function IsParagraphIdSet() As Boolean
        Dim ReturnValue As Boolean = False

        If paragraph.ParagraphId IsNot Nothing Then
            If paragraph.ParagraphId <> New DocumentFormat.OpenXml.HexBinaryValue("0").Value Then
                ReturnValue = True
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reflects only what GetProperties read at construction; later edits such as RemoveNumbering
    ''' or an Insert that strips numPr do not reset numberingId.
    ''' </summary>
    Public Function IsNumbering() As Boolean
        Dim ReturnValue As Boolean = False
        If numberingId <> -1 Then
            ReturnValue = True
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' A paragraph is controlled when its id starts with either prefix from settings. StartsWith is
    ''' case-sensitive here, unlike the case-insensitive id lookups in IsExist and the constructor.
    ''' </summary>
    Public Function IsControlled() As Boolean
        Dim ReturnValue As Boolean = False

        If paragraph Is Nothing Then
            Log("method IsControlled() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            If paragraph.ParagraphId IsNot Nothing Then

                If paragraph.ParagraphId.ToString.StartsWith(environment.settings.ParagraphControlledClonePreffix) _
                    Or paragraph.ParagraphId.ToString.StartsWith(environment.settings.ParagraphControlledPreffix) Then

                    ReturnValue = True

                End If

            End If
        Catch ex As Exception
            Log("MyParagraph.IsControlled exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' The same prefix test on a raw id string. ChangeId uses it to decide whether an id already in
    ''' use gets a clone id that keeps its last four characters; parId must not be Nothing.
    ''' </summary>
    Private Function IsControlled(ByVal parId As String) As Boolean
        Dim ReturnValue As Boolean = False

        If parId.StartsWith(environment.settings.ParagraphControlledClonePreffix) _
            Or parId.StartsWith(environment.settings.ParagraphControlledPreffix) Then
            ReturnValue = True
        End If

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Only paragraphs created with the header flag are reported as read-only; nothing in the
    ''' document itself is consulted.
    ''' </summary>
    Public Function IsReadOnly() As Boolean
        Return isInHeader
    End Function

    ''' <summary>
    ''' Returns an empty string both when the paragraph is missing and when it has no paraId, so
    ''' callers cannot tell the two cases apart from the result.
    ''' </summary>
    Public Function GetId() As String
        Dim ReturnValue As String = ""
        If paragraph IsNot Nothing AndAlso paragraph.ParagraphId IsNot Nothing Then
            ReturnValue = paragraph.ParagraphId.ToString
        End If

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Joins the text of direct Run children only, so runs nested inside hyperlinks or other
    ''' containers are not read. An exception keeps the text gathered up to that point.
    ''' </summary>
    Public Function GetAsText() As String
        Dim ReturnValue As String = ""

        If paragraph Is Nothing Then
            Log("method GetAsText() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            For Each runElement As Run In paragraph.Elements(Of Run)
                ReturnValue &= (New MyRun(runElement).GetAsText())
            Next


        Catch ex As Exception
            Log("MyParagraph.GetAsText exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Builds a div whose id is the paraId, whose style attribute comes from paragraphStyle, and
    ''' whose content is the HTML of each run, hyperlink and bookmark child in document order.
    ''' Because it calls OptimizeParagraphText first, reading a paragraph as HTML also merges runs
    ''' in the live document.
    ''' </summary>
    Public Function GetAsHTML(Optional parProcessingNumbering As Boolean = False) As String
        Dim ReturnValue As String = ""

        Log("* method MyParagpaph.GetAsHTML() * begin")
        If paragraph Is Nothing Then
            Log("method MyParagpaph.GetAsHTML() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            Dim sParagraphId As String
            Dim sParagraphNumberingPreffix As String = ""
            Dim sParagraphNumberingStyle As String = ""
            Dim sParagraphStyle As String = ""
            Dim iChildCounter As Integer


            If paragraph.ParagraphId Is Nothing Then
                sParagraphId = ""
            Else
                sParagraphId = paragraph.ParagraphId.ToString
            End If

            Log("id:" & sParagraphId & "")
            Log("isInHeader:" & isInHeader.ToString)

            ' paragraphStyle is Nothing only if GetProperties failed before creating it; the
            ' resulting exception is caught below and the method returns an empty string.
            sParagraphStyle = paragraphStyle.GetAsCSSText

            Log("paragraph style (paragraphStyle.GetAsCSSText):" & sParagraphStyle)


            ' Merges runs in the document itself before the children are walked, so the HTML
            ' reflects the merged runs.
            OptimizeParagraphText()


            ' Every div gets relative positioning, which also means the style attribute is always
            ' written.
            sParagraphStyle &= "position:relative;"

            If sParagraphStyle <> "" Then
                sParagraphStyle = "style=""" & sParagraphStyle & """"
            End If


            iChildCounter = 1

            Log("paragraph.ChildElements().Count:" & paragraph.ChildElements().Count.ToString)
            ' Other child types, such as paragraph properties or proofing marks, add nothing to
            ' the output.
            For Each ch As OpenXmlElement In paragraph.ChildElements

                Log("child #" & iChildCounter.ToString & " [" & TypeName(ch) & "] -----------------------------------------")

                If TypeOf ch Is Run Then
                    ReturnValue &= (New MyRun(CType(ch, Run), isInHeader)).GetAsHTML(environment.document)
                End If

                If TypeOf ch Is Hyperlink Then
                    ReturnValue &= (New MyHyperlink(CType(ch, Hyperlink), isInHeader)).GetAsHTML(environment.document)
                End If

                If TypeOf ch Is BookmarkStart Or TypeOf ch Is BookmarkEnd Then
                    ReturnValue &= (New MyBookmark(environment, ch)).GetAsHTML()
                End If

                iChildCounter += 1
            Next

            ' A paragraph whose children produced no HTML still renders one line break, so an
            ' empty paragraph keeps a line in the HTML.
            If ReturnValue = "" Then
                ReturnValue = "<br>"
                Log("Empty paragraph")
            End If

            ' A numbering id is registered with the environment the first time it is seen, so the
            ' shared MyNumbering can supply the prefix for this level. The prefix goes into a span
            ' whose id is the prefix with dots turned into underscores: prefix "2.1." gives id
            ' "numbering_2_1_". ChangeAsHTML later recognises such spans through IsNumberingTag.
            If parProcessingNumbering Then
                If IsNumbering() Then
                    If Not environment.numberings.IsContainsId(numberingId) Then
                        environment.numberings.AddNumbering(numberingId)
                    End If

                    Dim numbering As MyNumbering = environment.numberings.GetNumbering(numberingId)

                    If Not numbering Is Nothing Then
                        sParagraphNumberingPreffix = numbering.GetNumberingPreffix(numberingLevel, True)
                        ReturnValue = _
                        "<span id=""numbering_" & Replace(sParagraphNumberingPreffix, ".", "_") & """>" & sParagraphNumberingPreffix & "</span> " & ReturnValue
                        ' Written as a plain attribute num_counter="prefix" inside the div's
                        ' opening tag.
                        sParagraphNumberingStyle = "num_counter = """ & sParagraphNumberingPreffix & """"
                    End If
                End If
            End If

            ' With id 1A2B3C4D and no numbering, this gives <div id="1A2B3C4D"
            ' style="...position:relative;">content</div>, where the empty numbering attribute
            ' leaves extra spaces.
            ReturnValue = "<div id=""" & sParagraphId & """ " & _
                sParagraphNumberingStyle & " " & _
                sParagraphStyle & ">" & ReturnValue & "</div>"

        Catch ex As Exception
            Log("MyParagraph.GetAsHTML exception: " & ex.Message)
        End Try

        Log("* method MyParagraph.GetAsHTML:" & ReturnValue)

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the outer XML of a deep copy taken after the runs are merged. The copy's pPr element
    ''' is kept but emptied of all its children, while the live paragraph keeps its properties.
    ''' </summary>
    Public Function GetAsXML() As String
        Dim ReturnValue As String = ""
        If paragraph Is Nothing Then
            Log("method GetAsXML() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            Me.OptimizeParagraphText()

            Dim newParagraph As Paragraph = paragraph.CloneNode(True)

            If newParagraph.ParagraphProperties IsNot Nothing Then
                newParagraph.ParagraphProperties.RemoveAllChildren()
            End If

            ReturnValue = newParagraph.OuterXml
        Catch ex As Exception
            Log("MyParagraph.GetAsXML exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' These wrappers call Insert. parParagraphId is ByRef: it carries the requested id in and
    ''' returns the id actually given to the new paragraph, which can differ when the requested one
    ''' is already used.
    ''' </summary>
    Public Function InsertAsTextBefore(ByRef parParagraphId As String, _
                                       ByVal parSourceText As String, _
                                       ByVal parIsNumperingListItem As Boolean) As String
        Return Insert(parParagraphId, parSourceText, "text", parIsNumperingListItem, "before", True)
    End Function

    Public Function InsertAsTextAfter(ByRef parParagraphId As String, _
                                      ByVal parSourceText As String, _
                                      ByVal parIsNumperingListItem As Boolean) As String
        Return Insert(parParagraphId, parSourceText, "text", parIsNumperingListItem, "after", True)
    End Function

    ''' <summary>
    ''' Passes parIsSetAsTextIfXMLParseError on to Insert, so XML that cannot be parsed can go in as
    ''' literal text instead of failing with ERR_004.
    ''' </summary>
    Public Function InsertAsXMLBefore(ByRef parParagraphId As String, _
                                      ByVal parSourceText As String, _
                                      ByVal parIsNumperingListItem As Boolean, _
                                      Optional ByVal parIsSetAsTextIfXMLParseError As Boolean = False, _
                                      Optional ByVal parIsGenerateNewID As Boolean = True) As String

        Return Insert(parParagraphId, parSourceText, "xml", parIsNumperingListItem, "before", parIsSetAsTextIfXMLParseError)

    End Function

    Public Function InsertAsXMLAfter(ByRef parParagraphId As String, _
                                     ByVal parSourceText As String, _
                                     ByVal parIsNumperingListItem As Boolean, _
                                      Optional ByVal parIsSetAsTextIfXMLParseError As Boolean = False, _
                                      Optional ByVal parIsGenerateNewID As Boolean = True) As String

        Return Insert(parParagraphId, parSourceText, "xml", parIsNumperingListItem, "after", parIsSetAsTextIfXMLParseError)

    End Function

    ''' <summary>
    ''' Copies this paragraph with its properties, gives the copy an id, removes its runs, adjusts
    ''' its numbering, fills it from text or XML and places it next to this paragraph. Because the
    ''' copy keeps this paragraph's style and other properties, new content takes on its formatting.
    ''' It returns an empty string on success or an error code; with ERR_004 nothing is inserted.
    ''' </summary>
    Private Function Insert(ByRef parParagraphId As String, _
                            ByVal parSourceText As String, _
                            ByVal parSourceType As String, _
                            ByVal parIsNumperingListItem As Boolean, _
                            ByVal parPosition As String, _
                            ByVal parIsSetAsTextIfParseError As Boolean) As String

        Dim ReturnValue As String = ""

        Log("private method Insert() * begin, parSourceText:" & parSourceText)

        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method MyParagraph.Insert() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        ' Input that is only whitespace is refused before anything is cloned.
        If parSourceText.Trim = "" Then
            ReturnValue = Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS
            Log("method MyParagraph.Insert() error: " & "parameter [parSourceText] is empty")
            Return ReturnValue
        End If


        Dim isContinue As Boolean

        Try
            ' The copy is not yet in the document, but its wrapper still reads the style part
            ' through environment, so its numbering fields reflect the copied properties.
            Dim newMyParagraph As New MyParagraph(environment, paragraph.CloneNode(True))
            Dim isNumberingPropertiesExists As Boolean
            Log("clone paragraph:ok")

            Log("parParagraphId (before ChangeId):" & parParagraphId)
            ' ChangeId runs while the copy is detached, so IsExist sees only paragraphs already in
            ' the body. A requested id that is already in use is replaced by a generated one.
            newMyParagraph.ChangeId(parParagraphId)
            parParagraphId = CType(newMyParagraph.paragraph.ParagraphId, String)
            Log("parParagraphId (after ChangeId):" & parParagraphId)

            ' Removes the runs copied from the source so only the new content remains; properties,
            ' bookmarks, hyperlinks and other non-run children are kept.
            newMyParagraph.Clean()
            Log("newParagraph.Clean:ok")

            ' A list item keeps whatever numbering the copy took over from this paragraph.
            If parIsNumperingListItem Then
                If Not newMyParagraph.IsNumbering() Then
                    Log("need add numbering")
                End If


            Else
                ' A plain insert must not inherit list numbering from its source. Direct numPr is
                ' removed first, and only when there is none does the style reference go, which
                ' also drops the style's other formatting from the copy.
                If newMyParagraph.IsNumbering() Then
                    Log("need delete numbering")
                    isNumberingPropertiesExists = False
                    If newMyParagraph.paragraph.ParagraphProperties IsNot Nothing Then
                        If newMyParagraph.paragraph.ParagraphProperties.NumberingProperties IsNot Nothing Then
                            newMyParagraph.paragraph.ParagraphProperties.NumberingProperties.Remove()
                            isNumberingPropertiesExists = True
                        End If

                        ' Numbering that comes from the style goes with the copy's style.
                        If Not isNumberingPropertiesExists Then
                            If newMyParagraph.paragraph.ParagraphProperties.ParagraphStyleId IsNot Nothing Then
                                newMyParagraph.paragraph.ParagraphProperties.ParagraphStyleId.Remove()
                            End If

                        End If

                    End If

                End If
            End If

            ' Set here so the text branch needs no flag of its own; only an XML parse failure
            ' without fallback clears it.
            isContinue = True

            Select Case parSourceType
                Case "text"
                    Dim sourceRun As New MyRun

                    ' The whole text goes into one run appended after the copy's remaining non-run
                    ' children.
                    sourceRun.SetFromText(parSourceText)
                    newMyParagraph.paragraph.Append(sourceRun.run)

                    Log("add as text: ok")

                Case "xml"
                    ' Rewrites the w14:paraId value in the source text to the copy's new id before
                    ' parsing; ChangeParagraphIDInXML shows how the old value is located.
                    parSourceText = ChangeParagraphIDInXML(parSourceText, newMyParagraph.paragraph.ParagraphId.ToString)
                    Log("add as xml")

                    Dim xmlElem As System.Xml.Linq.XElement = Nothing
                    Try
                        ' A parse failure is logged and leaves xmlElem Nothing, which the next
                        ' check turns into the text fallback or ERR_004.
                        xmlElem = System.Xml.Linq.XElement.Parse(parSourceText)
                    Catch ex As Exception
                        Log("method MyParagraph.Insert() parsing error:" & ex.Message)
                    End Try

                    If xmlElem Is Nothing Then
                        If parIsSetAsTextIfParseError Then
                            Dim newTextRun As New MyRun
                            ' The fallback inserts the raw markup as visible text, including the
                            ' id substitution made above.
                            newTextRun.SetFromText(parSourceText)
                            newMyParagraph.paragraph.Append(newTextRun.run)

                            Log("parse error, add as text")
                        Else
                            Log("method MyParagraph.Insert() error: xml parse error")
                            ReturnValue = Errors.FunctionErrors.ERR_004_XML_PARSE_ERROR
                            isContinue = False
                        End If
                    Else

                        Log("xmlElem.ToString():" & xmlElem.ToString)
                        ' The parsed XML is written to a memory stream so OpenXmlReader can load
                        ' it as an Open XML element tree.
                        Dim sw As StreamWriter = New StreamWriter(New MemoryStream)
                        sw.Write(xmlElem.ToString)
                        sw.Flush()
                        sw.BaseStream.Seek(0, SeekOrigin.Begin)
                        Dim re As OpenXmlReader = OpenXmlReader.Create(sw.BaseStream)
                        ' Read moves to the first element of the stream, the fragment's root,
                        ' which LoadCurrentElement then loads together with all its children.
                        re.Read()
                        Log("re.ElementType():" & re.ElementType.ToString)
                        Dim elem As OpenXmlElement = re.LoadCurrentElement()
                        re.Close()

                        ' Both casts expect the reader to return an unknown element; any other
                        ' element type makes DirectCast throw, and the outer catch returns
                        ' ERR_000.
                        Me.LogOpenXmlUnknownElement(DirectCast(elem, OpenXmlUnknownElement))

                        isContinue = True
                        ' Only runs and their text and break children are taken from the parsed
                        ' element, as SetFromOpenXmlUnknownElement shows.
                        newMyParagraph.SetFromOpenXmlUnknownElement(DirectCast(elem, OpenXmlUnknownElement))


                        ' The source paragraph's mark run properties (rPr inside pPr) are applied
                        ' to every run in the copy. The value is Nothing when the source has no
                        ' pPr or no mark run properties.
                        Dim tmpRunProperties As ParagraphMarkRunProperties = GetDefaultRunProperties()
                        Log("get tmpRunProperties: ok")
                        ' Descendants also reaches runs inside hyperlinks kept from the clone, not
                        ' only the runs just appended.
                        For Each r As Run In newMyParagraph.paragraph.Descendants(Of Run)()
                            Dim newRun As New MyRun(r)
                            newRun.GetStyleFromParagraphMarkRunProperties(tmpRunProperties)

                            Log("copy RunProperties: ok")
                        Next

                        ' Merges the new runs, which now share formatting, into as few runs as
                        ' their breaks allow.
                        newMyParagraph.OptimizeParagraphText()

                    End If

                Case "html"
            End Select

            ' Any position string other than "after" or "before" (in any case) leaves the copy
            ' detached and still returns an empty string.
            If isContinue Then
                If parPosition.ToLower = "after" Then
                    Me.paragraph.InsertAfterSelf(newMyParagraph.paragraph)
                    Log("insert after: OK")
                ElseIf parPosition.ToLower = "before" Then
                    Me.paragraph.InsertBeforeSelf(newMyParagraph.paragraph)
                    Log("insert before: OK")
                End If
            End If

        Catch ex As Exception
            Log("method MyParagraph.Insert() exception: " & ex.Message)
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
        End Try

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Appends a new run to this paragraph for each direct child whose qualified name, namespace
    ''' URI then colon then local name, ends in "/main:r". Only the run's Text and break children
    ''' are copied, in order and with text taken as InnerText; run properties, tabs and every other
    ''' child are dropped, and the root's attributes are only logged.
    ''' </summary>
    Private Sub SetFromOpenXmlUnknownElement(ByRef parSourceElement As OpenXmlUnknownElement)
        Try
            Log("method MyParagraph.SetFromOpenXmlUnknownElement *** begin")
            If Not IsNothing(parSourceElement) Then
                If parSourceElement.HasAttributes Then
                    For Each att As OpenXmlAttribute In parSourceElement.GetAttributes
                        Log("attr [" & att.LocalName & "]:" & att.Value)
                    Next
                End If


                If parSourceElement.HasChildren Then

                    For Each child As OpenXmlElement In parSourceElement.ChildElements
                        If child.XmlQualifiedName.ToString.EndsWith("/main:r") Then

                            Dim newRun As New Run
                            For Each innerChild As OpenXmlElement In child.ChildElements
                                If innerChild.XmlQualifiedName.ToString.EndsWith("/main:t") Then
                                    newRun.AppendChild(Of Text)(New Text(innerChild.InnerText))
                                ElseIf innerChild.XmlQualifiedName.ToString.EndsWith("/main:br") Then
                                    newRun.AppendChild(Of DocumentFormat.OpenXml.Wordprocessing.Break)(New DocumentFormat.OpenXml.Wordprocessing.Break)
                                End If
                            Next

                            Me.paragraph.AppendChild(Of Run)(newRun)

                        End If

                    Next

                End If
            End If
        Catch ex As Exception
            Log("method MyParagraph.SetFromOpenXmlUnknownElement exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the element and its direct children. The loop variable is typed OpenXmlUnknownElement,
    ''' so a child of a known type throws a cast exception, which is caught and ends the listing.
    ''' </summary>
    Public Sub LogOpenXmlUnknownElement(ByRef parElement As OpenXmlUnknownElement)
        Try
            Log("-----------------")
            Log("parElement.HasAttributes:" & parElement.HasAttributes.ToString)
            Log("parElement.InnerText:" & parElement.InnerText)
            Log("parElement.Text:" & parElement.Text)
            Log("parElement.XmlQualifiedName:" & parElement.XmlQualifiedName.ToString)

            Log("-----------------")

            For Each chld As OpenXmlUnknownElement In parElement.ChildElements
                Log("chld.HasAttributes:" & chld.HasAttributes.ToString)
                Log("chld.InnerText:" & chld.InnerText)
                Log("chld.Text:" & chld.Text)
                Log("chld.XmlQualifiedName:" & chld.XmlQualifiedName.ToString)
                Log("***")
            Next

        Catch ex As Exception
            Log("method MyParagraph.LogOpenXmlUnknownElement exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes namespace declarations by cutting from each "xmlns" through the second double quote
    ''' after it, then searching again from the start. String.Replace removes every copy of the cut
    ''' text, not only the first. Example: in &lt;w:p xmlns:w="u"&gt;, "xmlns" is at 5 and the
    ''' quotes are at 13 and 15, so xmlns:w="u" is removed and &lt;w:p &gt; remains. A string that
    ''' starts with "xmlns" at index 0 is left as it is, since the loop needs a position above 0.
    ''' </summary>
    Public Function ReplaceXML(ByVal parXML As String) As String


        Dim iPosBegin As Integer
        Dim iPosEnd As Integer
        Dim ReturnValue As String = parXML

        Log("ReplaceXML, before:" & ReturnValue)

        iPosBegin = ReturnValue.IndexOf("xmlns")
        While iPosBegin > 0
            iPosEnd = ReturnValue.IndexOf("""", iPosBegin + 1)
            If iPosEnd > 0 Then iPosEnd = ReturnValue.IndexOf("""", iPosEnd + 1)
            If iPosBegin > 0 And iPosEnd > 0 Then
                ReturnValue = ReturnValue.Replace(ReturnValue.Substring(iPosBegin, (iPosEnd - iPosBegin) + 1), "")
            Else
                ' An "xmlns" without two quotes after it is left, and the search ends.
                Exit While
            End If

            iPosBegin = ReturnValue.IndexOf("xmlns")

        End While

        Log("ReplaceXML, after:" & ReturnValue)

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Chooses the new paraId. An empty request gets a counter-based id from GenerateNewId, and a
    ''' free id is used as given. An id already in the body gets a clone id derived from it when it
    ''' has a controlled prefix, and a generated id otherwise. The method returns an empty string
    ''' unless an exception occurs.
    ''' </summary>
    Public Function ChangeId(ByRef parNewId As String) As String
        Dim ReturnValue As String = ""
        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method MyParagraph.ChangeId() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            If parNewId = "" Then
                GenerateNewId()
            Else
                If IsExist(parNewId) Then
                    If IsControlled(parNewId) Then
                        GenerateNewCloneId(parNewId)
                    Else
                        GenerateNewId()
                    End If
                Else
                    ' The id is stored as the caller wrote it, with no case change, so callers
                    ' must pass valid hex digits.
                    paragraph.ParagraphId = CType(parNewId, DocumentFormat.OpenXml.HexBinaryValue)
                End If
            End If
        Catch ex As Exception
            Log("MyParagraph.ChangeId exception: " & ex.Message)
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Parses the HTML with the MSHTML htmlfile COM object and rebuilds the runs from the
    ''' descendants of the first div. Bookmark spans become bookmarks, numbering spans written by
    ''' GetAsHTML are skipped, and every other element becomes a run. Paragraph properties and
    ''' non-run children already present are kept, so the new elements are appended after them.
    ''' </summary>
    Public Function ChangeAsHTML(ByVal parSource As String) As String
        Dim ReturnValue As String = ""

        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method ChangeAsHTML() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        If parSource.Trim = "" Then
            ReturnValue = Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS
            Log("method ChangeAsHTML() error: Empty parameter [parSource]")
            Return ReturnValue
        End If

        Log("* method ChangeAsHTML * begin")
        Log("parSource:" & parSource)

        Try
            ' The object is created from its ProgId and used through the IHTMLDocument2 and
            ' IHTMLDocument3 interfaces.
            Dim ohtmlDoc As mshtml.HTMLDocument = CreateObject("htmlfile")

            Dim ohtmlDoc2 As mshtml.IHTMLDocument2 = ohtmlDoc
            Dim ohtmlDoc3 As mshtml.IHTMLDocument3 = ohtmlDoc2

            ' clear and write replace the document's content with the source; only the first div
            ' is used, and anything outside it is ignored.
            ohtmlDoc2.clear()

            ohtmlDoc2.write(parSource)
            Dim oElement As mshtml.IHTMLElement = ohtmlDoc3.getElementsByTagName("div").item(0)



            If oElement Is Nothing Then
                ReturnValue = Errors.FunctionErrors.ERR_005_HTML_PARSE_ERROR
                Log("ChangeAsHTML Error: div element is empty")
                Return ReturnValue
            End If


            ' all lists every descendant, nested ones included, so an element inside a span is
            ' visited after the span itself.
            Dim oCol As mshtml.IHTMLElementCollection = oElement.all


            ' Runs are removed only when the div contains elements, so a div holding only bare
            ' text leaves the existing runs in place and only merges them.
            If oCol.length > 0 Then
                'remove runs
                Me.RemoveChildElementByType("run")
            End If


            For Each myElement As mshtml.IHTMLElement In oCol
                If IsBookmarkTag(myElement) Then
                    Dim mb As New MyBookmark(environment, Nothing)
                    mb.SetFromHTMLElement(myElement, paragraph)
                    Me.paragraph.Append(mb.bookmark)
                ElseIf Not IsNumberingTag(myElement) Then
                    Dim mr As New MyRun
                    mr.SetFromHTMLElement(myElement)
                    Me.paragraph.Append(mr.run)
                End If

            Next

            Me.OptimizeParagraphText()

        Catch ex As Exception
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("MyParagraph.ChangeAsHTML exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' A span whose id starts with bs_ or be_ marks a bookmark start or end;
    ''' MyBookmark.SetFromHTMLElement builds the element from it.
    ''' </summary>
    Private Function IsBookmarkTag(ByRef parElement As mshtml.IHTMLElement) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            If parElement.tagName.ToUpper = "SPAN" Then
                If parElement.id IsNot Nothing Then
                    If parElement.id.StartsWith("bs_") Or parElement.id.StartsWith("be_") Then
                        ReturnValue = True
                    End If
                End If
            End If

        Catch ex As Exception
            Log("MyParagraph.IsBookmarkTag exception: " & ex.Message)
        End Try


        Return ReturnValue
    End Function

    ''' <summary>
    ''' Matches the spans that GetAsHTML writes around numbering prefixes, so a round trip through
    ''' HTML does not turn the prefix into run text.
    ''' </summary>
    Private Function IsNumberingTag(ByRef parElement As mshtml.IHTMLElement) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            If parElement.tagName.ToUpper = "SPAN" Then
                If parElement.id IsNot Nothing Then
                    If parElement.id.StartsWith("numbering_") Then
                        ReturnValue = True
                    End If
                End If
            End If

        Catch ex As Exception
            Log("MyParagraph.IsNumberingTag exception: " & ex.Message)
        End Try


        Return ReturnValue
    End Function

    ''' <summary>
    ''' Replaces every direct run with one run holding the whole text. Properties, bookmarks and
    ''' hyperlinks stay, and no merge pass is needed because only one run is added.
    ''' </summary>
    Public Function ChangeAsText(ByVal parSource As String) As String
        Dim ReturnValue As String = ""
        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method ChangeAsText() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        If parSource.Trim = "" Then
            ReturnValue = Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS
            Log("method ChangeAsText() error: Empty parameter [parSource]")
            Return ReturnValue
        End If

        Try
            Me.RemoveChildElementByType("run")

            Dim mr As New MyRun
            mr.SetFromText(parSource)

            paragraph.Append(mr.run)

        Catch ex As Exception
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("MyParagraph.ChangeAsText exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Replaces the whole paragraph with the parsed XML element and keeps the old paraId. When
    ''' parsing fails and fallback is on, it replaces only the direct runs with one run holding the
    ''' raw string as text. Fallback is on by default here, unlike in the insert methods.
    ''' </summary>
    Public Function ChangeAsXML(ByVal parParXMLNew As String, Optional ByVal parIsSetAsTextIfXMLParseError As Boolean = True) As String
        Dim ReturnValue As String = ""

        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method ChangeAsXML() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        If parParXMLNew.Trim = "" Then
            ReturnValue = Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS
            Log("method ChangeAsXML() error: Empty parameter [parSource]")
            Return ReturnValue
        End If


        Try
            Dim sParId As String
            ' Read before the swap, because the new element takes this id.
            sParId = GetId()

            Dim xmlElem As System.Xml.Linq.XElement = Nothing
            Try
                xmlElem = System.Xml.Linq.XElement.Parse(parParXMLNew)
            Catch ex As Exception
                Log("method ChangeAsXML() parsing error:" & ex.Message)
            End Try

            If xmlElem Is Nothing Then
                Log("method ChangeAsXML() xmlElem.IsEmpty: True")
                If parIsSetAsTextIfXMLParseError Then
                    Log("set new text")

                    ' ToList takes a snapshot, so every run goes, not only the first.
                    For Each myRuns As Run In Me.paragraph.Elements(Of Run).ToList()
                        myRuns.RemoveAllChildren()
                        myRuns.Remove()
                    Next
                    Log("Remove Runs: OK")

                    Dim runItem As New Run
                    ' The raw string becomes the text of a run that has no run properties.
                    runItem.Append(New Text(parParXMLNew))
                    paragraph.Append(runItem)

                    Log("Add new Run: OK")
                Else
                    ReturnValue = Errors.FunctionErrors.ERR_004_XML_PARSE_ERROR
                    Log("ChangeAsXML Error:" & ReturnValue)
                    Return ReturnValue
                End If
            Else

                Log("xmlElem.IsEmpty: False")
                Dim sw As StreamWriter = New StreamWriter(New MemoryStream)
                sw.Write(xmlElem.ToString)
                Log("sw.Write(xmlElem.ToString()):OK")
                sw.Flush()
                sw.BaseStream.Seek(0, SeekOrigin.Begin)
                Dim re As OpenXmlReader = OpenXmlReader.Create(sw.BaseStream)
                Log("create OpenXmlReader:OK")
                re.Read()
                Log("read: OK")
                Dim elem As OpenXmlElement = re.LoadCurrentElement()
                re.Close()

                ' The whole paragraph element, properties included, is swapped for the parsed one;
                ' nothing from the old element is merged in but its id.
                paragraph.Parent.ReplaceChild(elem, paragraph)
                Log("LoadCurrentElement: OK")
                ' Writes the old id as a w14:paraId attribute on the new element, replacing any id
                ' the XML carried. This object's paragraph field still refers to the replaced
                ' element, so later calls through this wrapper act on a detached paragraph.
                elem.SetAttribute(New OpenXmlAttribute("w14", "paraId", "http://schemas.microsoft.com/office/word/2010/wordml", sParId))

                Log("set ParagraphId: OK")
                Log("ChangeAsXML:OK")
            End If


        Catch ex As Exception
            Log("method ChangeAsXML exception: " & ex.Message)
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
        End Try


        Return ReturnValue

    End Function

    ''' <summary>
    ''' Declared as Object but returns only an empty string or an error code string. It removes
    ''' numbering the same way Insert does: direct numPr first, otherwise the style reference.
    ''' numberingId is not reset, so IsNumbering and GetAsHTML on this object still report the old
    ''' list.
    ''' </summary>
    Public Function RemoveNumbering() As Object
        Dim ReturnValue As Object = ""
        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method MyParagrahp.RemoveNumbering() error: Paragraph object is nothing")
            Return ReturnValue
        End If


        Try
            If IsNumbering() Then
                Log("need delete numbering")
                Dim isNumberingPropertiesExists As Boolean = False
                If paragraph.ParagraphProperties IsNot Nothing Then
                    If paragraph.ParagraphProperties.NumberingProperties IsNot Nothing Then
                        paragraph.ParagraphProperties.NumberingProperties.Remove()
                        isNumberingPropertiesExists = True
                    End If

                    If Not isNumberingPropertiesExists Then
                        If paragraph.ParagraphProperties.ParagraphStyleId IsNot Nothing Then
                            paragraph.ParagraphProperties.ParagraphStyleId.Remove()
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("MyParagraph.RemoveNumbering exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' When the paragraph sits in a table cell, a new empty paragraph is appended to the cell
    ''' before the removal, so the cell still holds a paragraph. This object keeps the removed
    ''' element afterwards.
    ''' </summary>
    Public Function Delete() As String
        Dim ReturnValue As String = ""
        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method MyParagraph.Delete() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            If TypeOf (Me.paragraph.Parent) Is TableCell Then
                Me.paragraph.Parent.AppendChild(Of Paragraph)(New Paragraph)
            End If

            Me.paragraph.Remove()
            Log("method MyParagraph.Delete: OK")
        Catch ex As Exception
            Log("method MyParagraph.Delete exception: " & ex.Message)
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Removes only direct Run children; hyperlinks, bookmarks and properties remain.
    ''' </summary>
    Public Function Clean() As String
        Dim ReturnValue As String = ""

        If paragraph Is Nothing Then
            ReturnValue = Errors.FunctionErrors.ERR_001_NOT_FOUND
            Log("method MyParagraph.Clean() error: Paragraph object is nothing")
            Return ReturnValue
        End If

        Try
            Me.RemoveChildElementByType("run")
            Log("method MyParagraph.Clean: OK")
        Catch ex As Exception
            Log("method MyParagraph.Clean exception: " & ex.Message)
            ReturnValue = Errors.FunctionErrors.ERR_000_EXCEPTION
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Walks a snapshot of the direct runs and folds a run's text into the last Text element of the
    ''' current chain's first run, then removes the run. A run is folded when it directly follows
    ''' that run and either has equal run properties or holds only whitespace. Example: "Hel" and
    ''' "lo" with the same bold properties become one run "Hello", and a whitespace-only run with
    ''' other properties is absorbed and loses its own formatting.
    ''' </summary>
    Private Sub OptimizeParagraphText()
        'Remove duplicated Run with same RunProperty
        Log("* method MyParagraph.OptimizeParagraphText() * begin")
        Log("text:" & Me.GetAsText)

        Try
            Dim previousMyRun As MyRun = Nothing
            Dim currentMyRun As MyRun = Nothing

            ' Because the list is a snapshot, removing or inserting runs inside the loop does not
            ' disturb the iteration, and a run inserted by the split below is not visited.
            Dim listOfRuns As List(Of Run) = paragraph.Elements(Of Run).ToList()
            Dim iCounter As Integer = 1
            For Each r As Run In listOfRuns
                currentMyRun = New MyRun(r)
                Log("run(" & iCounter.ToString & ") text:" & currentMyRun.GetAsText)
                Dim bSpaceOrEmpty As Boolean = currentMyRun.GetAsText().Trim = ""
                Log("bSpaceOrEmpty:" & bSpaceOrEmpty.ToString)
                ' Only runs that directly follow each other merge; a bookmark start or end, or any
                ' other element, between two runs starts a new chain. So does a run holding a break,
                ' since text added to its last text element could land before that break.
                If previousMyRun Is Nothing OrElse r.PreviousSibling() IsNot previousMyRun.run OrElse previousMyRun.IsHaveBreak Then
                    previousMyRun = currentMyRun
                    Log("first element")
                Else

                    ' Or evaluates both sides. bSpaceOrEmpty lets whitespace-only runs merge
                    ' whatever their properties.
                    If previousMyRun.IsRunPropertiesEqual(currentMyRun.runProperties) Or bSpaceOrEmpty Then
                        Log("IsRunPropertiesEqual: TRUE")
                        If currentMyRun.IsHaveBreak Then
                            Log("IsHaveBreak: TRUE")
                            ' A run whose breaks all come before its text is split in two. The
                            ' original keeps the break, and a copy placed right after it keeps the
                            ' text; the next matching runs merge into the copy. A run with text
                            ' before a break stays whole, and the next run starts a new chain.
                            If currentMyRun.GetAsText() <> "" AndAlso Not currentMyRun.run.Elements(Of Break)().Any(Function(b) b.ElementsBefore().OfType(Of Text)().Any()) Then

                                Dim tmpMyRun As New MyRun(currentMyRun)

                                tmpMyRun.RemoveChildElementByType("break")
                                currentMyRun.RemoveChildElementByType("text")


                                paragraph.InsertAfter(Of Run)(tmpMyRun.run, currentMyRun.run)
                                currentMyRun = tmpMyRun
                                previousMyRun = currentMyRun
                            End If
                        Else

                            ' A run that holds an embedded object stays where it is. The next
                            ' run's previous sibling is then that run, so a new chain starts after
                            ' it.
                            If Not currentMyRun.IsHaveEmbeddedObject Then
                                Log("IsHaveEmbeddedObject: FALSE (only text)")
                                ' If GetLastTextElement returns Nothing, the exception ends the
                                ' pass, and merges already made are kept.
                                Dim txt As Text = previousMyRun.GetLastTextElement()
                                txt.Text = txt.Text & currentMyRun.GetAsText
                                ' Removing the merged run makes the next run a direct sibling of
                                ' the chain's first run again, which keeps the chain going.
                                currentMyRun.run.Remove()
                            End If

                        End If
                    Else
                        previousMyRun = currentMyRun
                        Log("IsRunPropertiesEqual: FALSE")

                    End If

                End If

                iCounter += 1
            Next

        Catch ex As Exception
            Log("MyParagraph.OptimizeParagraphText exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fills paragraphStyle and the numbering fields in two layers, first from the linked style's
    ''' pPr and then from the paragraph's own pPr, so values read later overwrite earlier ones.
    ''' Example: a style with numId 3 and ilvl 0, plus a direct numPr holding only ilvl 1, gives
    ''' numberingId 3 and numberingLevel 1.
    ''' </summary>
    Private Sub GetProperties()
        Log("* method MyParagraph.GetProperties() * begin")

        Try
            paragraphStyle = New MyTextStyle
            Dim styleBase As Style = GetStyleObject()

            If Not styleBase Is Nothing Then
                Log("style not empty")
                LogElementStructure(styleBase)
                Dim styleParagraphProperties As StyleParagraphProperties
                ' Takes the first pPr found anywhere in this one style; styles it is based on are
                ' not followed.
                styleParagraphProperties = styleBase.Descendants(Of StyleParagraphProperties)().FirstOrDefault()
                If Not styleParagraphProperties Is Nothing Then
                    Log("styleParagraphProperties not empty")

                    LogElementStructure(styleParagraphProperties)
                    paragraphStyle.GetFromObject(styleParagraphProperties)
                    Me.GetNumbering(styleParagraphProperties)
                    Log("load from styleParagraphProperties: OK")
                End If
            End If

            Log("load from paragraph properties")
            If paragraph.ParagraphProperties IsNot Nothing Then
                LogElementStructure(paragraph.ParagraphProperties)
            Else
                Log("ParagraphProperties is nothing")

            End If

            ' Runs even when ParagraphProperties is Nothing; GetNumbering returns at once in that
            ' case.
            paragraphStyle.GetFromObject(paragraph.ParagraphProperties)
            Me.GetNumbering(paragraph.ParagraphProperties)
            Log("load from paragraph properties:OK")
        Catch ex As Exception
            Log("MyParagraph.GetProperties exception: " & ex.Message)
        End Try

        Log("* method MyParagraph.GetProperties() * end")
    End Sub

    ''' <summary>
    ''' Reads numId and ilvl from the numbering properties of a style's or a paragraph's
    ''' properties; without them both values stay as they are.
    ''' </summary>
    Private Sub GetNumbering(ByVal parProperties As OpenXmlElement)
        If parProperties Is Nothing Then Exit Sub
        Dim numberingProperties As NumberingProperties = parProperties.GetFirstChild(Of NumberingProperties)()
        If numberingProperties Is Nothing Then Exit Sub

        If numberingProperties.NumberingId IsNot Nothing Then
            ' A numId or ilvl element without a val attribute throws here; GetProperties catches
            ' the exception and keeps the values read before it.
            numberingId = numberingProperties.NumberingId.Val.Value
        End If
        If numberingProperties.NumberingLevelReference IsNot Nothing Then
            numberingLevel = numberingProperties.NumberingLevelReference.Val.Value
        End If
    End Sub

    ''' <summary>
    ''' Looks up the paragraph's pStyle id among the paragraph-type styles of the styles part,
    ''' comparing ids exactly. It returns Nothing when there is no pStyle, no styles part or no
    ''' matching style.
    ''' </summary>
    Private Function GetStyleObject() As Style
        Dim ReturnValue As Style = Nothing

        Try
            If paragraph IsNot Nothing Then
                If paragraph.ParagraphProperties IsNot Nothing Then
                    If paragraph.ParagraphProperties.ParagraphStyleId IsNot Nothing Then
                        Dim stylePart As StyleDefinitionsPart = environment.document.MainDocumentPart.StyleDefinitionsPart
                        If Not stylePart Is Nothing Then
                            ReturnValue = (From st As Style In stylePart.Styles.Elements(Of Style)()
                                        Where st.StyleId = paragraph.ParagraphProperties.ParagraphStyleId.Val.ToString _
                                        AndAlso st.Type.Value = StyleValues.Paragraph).FirstOrDefault

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Log("method MyParagraph.GetStyleObject() exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Takes the next free id from a counter shared through environment. The id is "7777" followed
    ''' by the counter as four hex digits, so counter 26 gives 7777001A. Ids already in the body are
    ''' skipped, and the counter advances for every value tried.
    ''' </summary>
    Public Sub GenerateNewId()
        Try

            ' Starts one past the last counter value, so this environment never hands out the same
            ' generated id twice. At 65536 the hex form has five digits, the padding count becomes
            ' negative and the String constructor throws; the catch logs it and no id is set.
            For i As Integer = environment.iLastParagraphCounterId + 1 To 65536
                environment.iLastParagraphCounterId = i
                Dim newId As New DocumentFormat.OpenXml.HexBinaryValue("7777" & New String("0"c, 4 - Hex(i).Length) & Hex(i))

                If Not IsExist(newId.ToString) Then
                    Log("MyParagraph.GenerateNewId:" & newId.ToString)
                    paragraph.ParagraphId = newId

                    Exit For
                End If
            Next

        Catch ex As Exception
            Log("method MyParagraph.GetNewId exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds "0E", a two-digit hex counter starting at 01, then the last four characters of the
    ''' source id, and keeps the first value not found in the body. For source 7777001A it tries
    ''' 0E01001A, then 0E02001A, and so on. A source shorter than four characters is used whole.
    ''' </summary>
    Public Sub GenerateNewCloneId(ByVal parId As String)
        Try
            If parId.Length >= 4 Then
                parId = Right(parId, 4)
            End If
            ' The counter restarts at 1 on every call, so uniqueness rests on IsExist alone. At
            ' 256 the hex form has three digits and the String constructor throws, so once 01 to
            ' FF are all taken the catch ends the search and the id is left unchanged.
            For i As Integer = 1 To 256
                Dim newId As New DocumentFormat.OpenXml.HexBinaryValue("0E" & New String("0"c, 2 - Hex(i).Length) & Hex(i) & parId)
                If Not IsExist(newId.ToString) Then
                    Log("MyParagraph.GenerateNewCloneId:" & newId.ToString)
                    paragraph.ParagraphId = newId
                    Exit For
                End If
            Next

        Catch ex As Exception
            Log("method MyParagraph.GenerateNewCloneId exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Used by ChangeId and both id generators to keep paraIds unique within the body.
    ''' </summary>
    Private Function IsExist(ByVal parId As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' First throws when no paragraph matches, and the catch turns that into False, so any
            ' exception here reads as not found. The match ignores case and paragraphs without an
            ' ID, and covers only the main document part, so headers and footers are not searched.
            Dim par = (From p As Paragraph In environment.document.MainDocumentPart.RootElement.Descendants(Of Paragraph)
                      Where p.ParagraphId IsNot Nothing AndAlso p.ParagraphId.ToString.ToUpper = parId.ToUpper).First
            If par IsNot Nothing Then
                ReturnValue = True
            End If
        Catch ex As Exception
            Log("method MyParagraph.IsExist exception: " & ex.Message)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Walks back only through earlier sibling paragraphs in the same container and returns the
    ''' first numPr it finds, either direct or from that paragraph's style. Returns Nothing when no
    ''' earlier sibling has numbering.
    ''' </summary>
    Private Function GetNumberingFromPreviousParagraphs() As NumberingProperties
        Dim tmpNumberingProperties As NumberingProperties = Nothing

        Dim isNumberingFound As Boolean = False
        Dim tmpPreviousParagraph As Paragraph = paragraph.PreviousSibling(Of Paragraph)

        Do While Not tmpPreviousParagraph Is Nothing
            If Not tmpPreviousParagraph.ParagraphProperties Is Nothing Then
                If Not tmpPreviousParagraph.ParagraphProperties.NumberingProperties Is Nothing Then
                    tmpNumberingProperties = tmpPreviousParagraph.ParagraphProperties.NumberingProperties
                    Exit Do
                Else
                    If Not tmpPreviousParagraph.ParagraphProperties.ParagraphStyleId Is Nothing Then
                        If Not tmpPreviousParagraph.ParagraphProperties.ParagraphStyleId Is Nothing Then
                            Dim stylePart As StyleDefinitionsPart = environment.document.MainDocumentPart.StyleDefinitionsPart
                            If Not stylePart Is Nothing Then
                                Dim tmpStyle As Style = (From st As Style In stylePart.Styles.Elements(Of Style)()
                                            Where st.StyleId = tmpPreviousParagraph.ParagraphProperties.ParagraphStyleId.Val.ToString AndAlso st.Type.Value = StyleValues.Paragraph).FirstOrDefault

                                If Not tmpStyle Is Nothing Then
                                    If Not tmpStyle.StyleParagraphProperties Is Nothing Then

                                        If Not tmpStyle.StyleParagraphProperties.NumberingProperties Is Nothing Then
                                            tmpNumberingProperties = tmpStyle.StyleParagraphProperties.NumberingProperties
                                            Exit Do

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            tmpPreviousParagraph = tmpPreviousParagraph.PreviousSibling(Of Paragraph)
        Loop

        Return tmpNumberingProperties
    End Function

    ''' <summary>
    ''' Handles only "run", in any case, by removing the direct Run children; any other name does
    ''' nothing.
    ''' </summary>
    Private Sub RemoveChildElementByType(ByVal parTypeName As String)
        Try
            Select Case parTypeName.ToLower
                Case "run"
                    Me.paragraph.RemoveAllChildren(Of Run)()
            End Select
        Catch ex As Exception
            Log("MyParagraph.RemoveChildElementByType exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the eight characters after the first double quote that follows the first occurrence
    ''' of the name. For &lt;w:p w14:paraId="1A2B3C4D"&gt; and the name "w14:paraId" the result is
    ''' 1A2B3C4D. A name that is missing or at position 0 gives an empty string, and fewer than
    ''' eight remaining characters throw to the caller.
    ''' </summary>
    Private Function GetParameterFromXML(ByVal parSourceXML As String, ByVal parParameterName As String) As String
        Dim ReturnValue As String = ""
        Dim iPos As Integer
        iPos = parSourceXML.IndexOf(parParameterName)
        If iPos > 0 Then
            iPos = parSourceXML.IndexOf("""", iPos)
            If iPos > 0 Then
                ReturnValue = parSourceXML.Substring(iPos + 1, 8)

            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the old value the same way as GetParameterFromXML, eight characters after the first
    ''' quote, then replaces every occurrence of w14:paraId="old" with the new id. An empty new id,
    ''' a missing attribute or too short a string returns the text unchanged.
    ''' </summary>
    Private Function ChangeParagraphIDInXML(ByVal parParXML As String, ByVal parNewID As String) As String
        Dim ReturnValue As String = parParXML
        Dim iPos As Integer
        Dim tmpID As String
        Try
            If parNewID <> "" Then
                iPos = parParXML.IndexOf("w14:paraId")
                Log("iPos:" & iPos.ToString)
                If iPos > 0 Then
                    iPos = parParXML.IndexOf("""", iPos)
                    tmpID = parParXML.Substring(iPos + 1, 8)
                    Log("tmpID:" & tmpID)
                    ReturnValue = parParXML.Replace("w14:paraId=""" & tmpID & """", "w14:paraId=""" & parNewID & """")
                End If
            End If

        Catch ex As Exception
            Log("ChangeParagraphIDInXML exception: " & ex.Message)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns this paragraph's mark run properties, the rPr inside pPr, or Nothing when there is
    ''' none; Insert applies them to each run of a copy built from XML.
    ''' </summary>
    Private Function GetDefaultRunProperties() As ParagraphMarkRunProperties
        Dim ReturnValue As ParagraphMarkRunProperties = Nothing


        Try
            If paragraph.ParagraphProperties IsNot Nothing Then
                ReturnValue = paragraph.ParagraphProperties.ParagraphMarkRunProperties
            End If

        Catch ex As Exception
            Log("ChangeParagraphIDInXML exception: " & ex.Message)

        End Try

        Return ReturnValue
    End Function

End Class
