' Wraps one Open XML Word document for COM clients so they can open a template copy, change it and
' save it. OpenDocument must run first: it creates `environment`, and every later method works on
' `environment.document`. The later methods add read-only protection, add a barcode to the headers
' with font embedding, export HTML, or hand out bookmark and paragraph list wrappers. Afterwards
' SaveDocument or SaveDocumentToResponse writes the result, and CloseDocument releases the
' package. Failures are caught and returned as error-code strings from `Errors.FunctionErrors`,
' with an empty string meaning success. Diagnostics go to one shared log file, and only while
' debug mode is on.
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml

<ComClass(ProcessingWord.ClassId, ProcessingWord.InterfaceId, ProcessingWord.EventsId)> _
Public Class ProcessingWord

#Region "COM GUIDs"
    ''' <summary>
    ''' These three constants feed the ComClass attribute, and COM clients bind to the class, its
    ''' interface and its events interface by them, so changing one breaks clients that are already
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "77e02406-b705-4127-949b-26c0d17e9531"
    Public Const InterfaceId As String = "778b69bd-8425-48ab-8aaa-85819e460801"
    Public Const EventsId As String = "7707514e-5312-4d21-a073-5ca773dda611"
#End Region

#Region "Declaration"
    ' The COM requires that the class make a constructor available
    ' that takes no arguments.
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Written to the log as a header line by SetLogFilePath.
    ''' </summary>
    Private Const currentVersion As String = "4.1.4 (word) / 02.04.2020"


    ''' <summary>
    ''' Shared, so every instance appends to the same file; until SetLogFilePath runs it is Nothing,
    ''' and Log then silently writes nothing.
    ''' </summary>
    Public Shared logFilePath As String
    ''' <summary>
    ''' Shared and on by default, so SetDebugMode on any instance switches logging for all
    ''' instances.
    ''' </summary>
    Public Shared bDebugMode As Boolean = True


    ''' <summary>
    ''' Set only by OpenDocument; methods called before it, or after CloseDocument clears the
    ''' document, fail on a null reference and return ERR_000.
    ''' </summary>
    Public environment As DocumentEnvironment = Nothing
    ''' <summary>
    ''' Becomes True only when OpenDocument loads the file into memory.
    ''' </summary>
    Private bStreamLoadSave As Boolean = False
    ''' <summary>
    ''' In-memory copy of the document in stream mode; the package writes its changes back into this
    ''' stream, which SaveDocumentToResponse then sends.
    ''' </summary>
    Private ioStream As MemoryStream
    Private iLastParagraphCounterId As Integer

    Public bookmarkMap As IDictionary(Of String, BookmarkStart)
    Public bookmarkNames As List(Of String)
    Public bookmarkInsertNames As List(Of String)
    Public bookmarkHeaderMap As IDictionary(Of String, HeaderPart)

#End Region

#Region "Open/Save/Close document"

    ''' <summary>
    ''' Returns an empty string on success, otherwise an error code; the document is opened for
    ''' editing in both modes.
    ''' </summary>
    Public Function OpenDocument(ByVal parTemplateFilePath As String, ByVal parDownloadFilePath As String, Optional ByVal parSteramOpen As Boolean = False) As String
        Dim retVal As String = ""

        Log("* method ProcessingWord.OpenDocument * begin * pars: parTemplateFilePath=" + parTemplateFilePath + ", parDownloadFilePath=" + parDownloadFilePath + ", parSteramOpen=" + parSteramOpen.ToString)
        Try

            ' The comparison ignores case, so one path written in two casings is never copied onto
            ' itself. A download file that already exists is reused as it is and the template is
            ' ignored, e.g. a second call with the same paths reopens the file edited earlier.
            If UCase(parDownloadFilePath) <> UCase(parTemplateFilePath) Then
                If My.Computer.FileSystem.FileExists(parDownloadFilePath) = False Then
                    If My.Computer.FileSystem.FileExists(parTemplateFilePath) = True Then
                        My.Computer.FileSystem.CopyFile(parTemplateFilePath, parDownloadFilePath)
                        ' Checks that the copy really produced the target before trying to open
                        ' it.
                        If Not My.Computer.FileSystem.FileExists(parDownloadFilePath) Then
                            retVal = Errors.FunctionErrors.ERR_006_CANNOT_CREATE_FILE
                            Log(retVal)
                            ' Jumps past the closing log entry straight to the return with the
                            ' error code.
                            GoTo GET_OUT
                        End If
                    Else
                        retVal = Errors.FunctionErrors.ERR_007_FILE_NOT_FOUND
                        Log(retVal)
                        GoTo GET_OUT
                    End If
                End If
            End If

            ' File mode edits the download file on disk directly, so saved changes land in that
            ' file.
            If Not parSteramOpen Then
                environment = New DocumentEnvironment(WordprocessingDocument.Open(parDownloadFilePath, True))
                Log("Open document (TO FILE) result: OK")
            Else
                ' Stream mode reads the whole file into memory; edits never reach the file on disk
                ' and are only delivered through SaveDocumentToResponse.
                bStreamLoadSave = True
                ioStream = New MemoryStream
                Dim fileBuffer As Byte() = System.IO.File.ReadAllBytes(parDownloadFilePath)
                ioStream.Write(fileBuffer, 0, fileBuffer.Length)
                environment = New DocumentEnvironment(WordprocessingDocument.Open(ioStream, True))
                Log("Open document (TO STREAM) result: OK")
            End If

        Catch ex As Exception
            ' An open failure still reaches the closing log entry, and `environment` keeps
            ' whatever value it had before.
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("ProcessingWord.OpenDocument exception: " + ex.Message)
        End Try
        Log("* method ProcessingWord.OpenDocument * end *")
GET_OUT:
        Return retVal
    End Function

    ''' <summary>
    ''' Saves only the main document part's XML back into the package; headers, settings and the
    ''' font table are not written by this call.
    ''' </summary>
    Public Function SaveDocument() As String
        Dim retVal As String = ""
        Try
            environment.document.MainDocumentPart.RootElement.Save()

            Log("Save document result: OK")
        Catch ex As Exception
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("ProcessingWord.SaveDocument exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    Public Function SaveDocumentToResponse(ByRef parResponse As Object) As String
        Dim retVal As String = ""
        Try
            ' The whole package (headers, settings, font table) is written into the stream.
            environment.document.Save()
            ' This needs a document opened in stream mode, because ioStream is only created there.
            parResponse.BinaryWrite(ioStream.ToArray())
            Log("Save document to response result: OK")
        Catch ex As Exception
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("ProcessingWord.SaveDocument(parResponse) exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Close releases the package, and clearing the reference makes any later call fail and return
    ''' ERR_000 until OpenDocument runs again.
    ''' </summary>
    Public Function CloseDocument() As String
        Dim retVal As String = ""
        Try
            environment.document.Close()
            environment.document = Nothing
            Log("Close document result: OK")
        Catch ex As Exception
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("ProcessingWord.CloseDocument exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Makes the document read-only with enforcement on; needs a DocumentSettingsPart, otherwise
    ''' the null reference is caught and ERR_000 is returned.
    ''' </summary>
    Public Function AddDocumentProtection() As String
        Dim retVal As String = ""
        Try
            Dim docProtection As New DocumentProtection() With
        {
            .Edit = DocumentProtectionValues.ReadOnly,
            .Enforcement = New OnOffValue(True),
            .CryptographicAlgorithmClass = CryptAlgorithmClassValues.Hash,
            .CryptographicProviderType = CryptProviderValues.RsaFull,
            .CryptographicAlgorithmType = CryptAlgorithmValues.TypeAny,
            .CryptographicAlgorithmSid = 4,
            .CryptographicSpinCount = 50000UI
        }

            ' Only the first protection element found is removed, so after one call the settings
            ' hold exactly the new one unless several existed before.
            Dim existingDocumentProtection As DocumentProtection = environment.document.MainDocumentPart.DocumentSettingsPart.Settings.Descendants(Of DocumentProtection)().FirstOrDefault()

            If existingDocumentProtection IsNot Nothing Then
                existingDocumentProtection.Remove()
            End If

            environment.document.MainDocumentPart.DocumentSettingsPart.Settings.AppendChild(docProtection)
        Catch ex As Exception
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method ProcessingWord.AddDocumentProtection exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Builds one paragraph with a bold caption line and a barcode line, puts a copy at the top of
    ''' every header, and makes sure the barcode font is known to the document, embedding it from
    ''' the Windows fonts folder when it is missing.
    ''' </summary>
    Public Function AddBarCode(ByVal parText As String, ByVal parBarCode As String, ByVal parBarCodeFontName As String, ByVal parBarCodeFontSize As Integer) As String
        Dim retVal As String = ""

        Try
            Log("method ProcessingWord.AddBarCode")
            Log("parText:" + parText)
            Log("parBarCode:" + parBarCode)
            Log("parBarCodeFontName:" + parBarCodeFontName)
            Log("parBarCodeFontSize:" + parBarCodeFontSize.ToString)

            Dim myParagraph As New DocumentFormat.OpenXml.Wordprocessing.Paragraph
            Dim myRun As New DocumentFormat.OpenXml.Wordprocessing.Run
            Dim myRunProperties As New DocumentFormat.OpenXml.Wordprocessing.RunProperties
            myRunProperties.Append(New DocumentFormat.OpenXml.Wordprocessing.Bold)
            myRunProperties.Append(New DocumentFormat.OpenXml.Wordprocessing.RunFonts With {.Ascii = "Arial", .HighAnsi = "Arial"})
            ' Font sizes are in half-points, so "16" gives an 8 pt caption.
            myRunProperties.Append(New DocumentFormat.OpenXml.Wordprocessing.FontSize With {.Val = "16"})
            myRun.Append(myRunProperties)

            myRun.Append(New DocumentFormat.OpenXml.Wordprocessing.Text(parText))
            ' The break puts the barcode run on the next line inside the same paragraph.
            myRun.Append(New DocumentFormat.OpenXml.Wordprocessing.Break())
            myParagraph.Append(myRun)


            myRun = New DocumentFormat.OpenXml.Wordprocessing.Run
            myRunProperties = New DocumentFormat.OpenXml.Wordprocessing.RunProperties
            myRunProperties.Append(New DocumentFormat.OpenXml.Wordprocessing.RunFonts With {.Ascii = parBarCodeFontName, .HighAnsi = parBarCodeFontName})
            ' The caller gives points and the XML wants half-points, e.g. a size of 20 becomes
            ' "40".
            myRunProperties.Append(New DocumentFormat.OpenXml.Wordprocessing.FontSize With {.Val = (parBarCodeFontSize * 2).ToString})
            myRun.Append(myRunProperties)
            myRun.Append(New DocumentFormat.OpenXml.Wordprocessing.Text(parBarCode))
            myParagraph.Append(myRun)
            Log("Create new paragraph: OK")

            Log("environment.document.MainDocumentPart.HeaderParts.Count:" + environment.document.MainDocumentPart.HeaderParts.Count.ToString)
            Dim bTmpEnableEmbeding As Boolean = False
            If bTmpEnableEmbeding Then
                If environment.document.MainDocumentPart.HeaderParts.Count > 0 Then
                    Log("HeaderParts.Count > 0")
                    Dim header As HeaderPart = environment.document.MainDocumentPart.HeaderParts.Last
                    Log("header.RootElement:" + TypeName(header.RootElement))
                    header.RootElement.FirstChild.InsertBeforeSelf(myParagraph.CloneNode(True))
                    Log("insert: OK")
                Else
                    Log("HeaderParts.Count = 0")
                End If
            End If
            ' Each header needs its own deep clone because an element can belong to only one
            ' parent; a header with no child elements has no FirstChild and throws, ending in
            ' ERR_000.
            For Each header As HeaderPart In environment.document.MainDocumentPart.HeaderParts
                header.RootElement.FirstChild.InsertBeforeSelf(myParagraph.CloneNode(True))
            Next

            Dim bBarCodeFontExists As Boolean = False
            ' Font names are matched without regard to case; a match only logs whether the entry
            ' has an embedded regular face and never embeds anything again.
            For Each currentFont As Font In environment.document.MainDocumentPart.FontTablePart.Fonts.ChildElements
                Log("name:" + currentFont.Name.Value)
                If parBarCodeFontName.ToUpper = currentFont.Name.Value.ToUpper Then
                    Log("BARCODE FONT!!!")
                    bBarCodeFontExists = True
                    ' A font listed without an embedded regular face has no part.
                    Dim fontPart As FontPart = If(currentFont.EmbedRegularFont Is Nothing, Nothing, environment.document.MainDocumentPart.FontTablePart.GetPartById(currentFont.EmbedRegularFont.Id))
                    If fontPart Is Nothing Then
                        Log("Part is NOTHING")
                    Else
                        Log("TypeName(fontPart):" + TypeName(fontPart))
                        Log("ContentType:" + fontPart.ContentType)
                    End If
                End If
            Next

            If Not bBarCodeFontExists Then
                ' The font file name must equal the font name plus ".ttf", e.g. "Code39" is looked
                ' for as Fonts\Code39.ttf under the Windows directory; if no such file exists,
                ' nothing is embedded and no error is returned.
                Dim sFontFilePath As String = System.Environment.GetEnvironmentVariable("WINDIR") + "\Fonts\" + parBarCodeFontName + ".ttf"
                Log("sFontFilePath:" + sFontFilePath)
                Log("FileExists(sFontFilePath):" + My.Computer.FileSystem.FileExists(sFontFilePath).ToString)

                If My.Computer.FileSystem.FileExists(sFontFilePath) Then
                    bTmpEnableEmbeding = True
                    If bTmpEnableEmbeding Then
                        Dim settings As DocumentSettingsPart = environment.document.MainDocumentPart.DocumentSettingsPart
                        If Not IsNothing(settings) Then
                            ' These settings make Word keep embedded TrueType fonts and save only
                            ' the glyphs used when the document is saved again.
                            settings.RootElement.Append(New DocumentFormat.OpenXml.Wordprocessing.EmbedTrueTypeFonts With {.Val = New OnOffValue(True)})
                            settings.RootElement.Append(New DocumentFormat.OpenXml.Wordprocessing.SaveSubsetFonts With {.Val = New OnOffValue(True)})
                            Log("settings names:")
                            For Each sectionObjectItem As OpenXmlElement In settings.RootElement.ChildElements
                                Log(TypeName(sectionObjectItem))
                            Next
                        Else
                            Log("settings is nothing")
                        End If

                        Log("begin")
                        ' The new font part is registered under a relationship id that is free in
                        ' the font table.
                        Dim newPart As FontPart = environment.document.MainDocumentPart.FontTablePart.AddFontPart(FontPartType.FontOdttf)
                        ' The font entry below refers to the data by this relationship id, so it
                        ' must be read from the same font table part that owns the new part.
                        Dim sTmpRelationShip As String = environment.document.MainDocumentPart.FontTablePart.GetIdOfPart(newPart)
                        Log("create new part:ok")
                        Log("partId:" + sTmpRelationShip)
                        Dim fontStream As New FileStream(sFontFilePath, FileMode.Open, FileAccess.Read)
                        Log("open file: OK")
                        ' The raw file bytes are copied into the new part, and only then is the
                        ' file stream closed.
                        newPart.FeedData(fontStream)
                        Log("newPart.FeedData(stream): OK")
                        fontStream.Close()
                        Log("close stream: OK")
                        Log("create embeded font object")
                        ' Font table entry for the barcode font, tied to the embedded data through
                        ' the relationship id.
                        Dim newEmbededFont As New Font()
                        newEmbededFont.Name = parBarCodeFontName
                        With newEmbededFont
                            .Panose1Number = New Panose1Number With {.Val = New HexBinaryValue("02000509000000020004")}
                            .FontCharSet = New FontCharSet With {.Val = "00"}
                            .FontFamily = New FontFamily With {.Val = FontFamilyValues.Modern}
                            .Pitch = New Pitch With {.Val = FontPitchValues.Fixed}
                            .FontSignature = New FontSignature() With {.UnicodeSignature0 = ("80000003"), .UnicodeSignature1 = ("00000040"), .UnicodeSignature2 = ("00000000"), .UnicodeSignature3 = ("00000000"), .CodePageSignature0 = ("00000001"), .CodePageSignature1 = ("00000000")}
                            .EmbedRegularFont = New EmbedRegularFont With {.FontKey = "{80B31E87-EE4E-466C-AF19-B15C5ECA35F7}", .Id = sTmpRelationShip}
                        End With

                        Log("create embeded font object: OK")
                        ' Once appended, later calls find the font by name and skip embedding.
                        environment.document.MainDocumentPart.FontTablePart.Fonts.Append(newEmbededFont)
                        Log("environment.document.MainDocumentPart.FontTablePart.Fonts.Append(newEmbededFont):OK")
                    End If
                End If
            End If


        Catch ex As Exception
            retVal = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method ProcessingWord.AddBarcode exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Builds HTML from the first header and then the document body, in document order; only
    ''' paragraphs and tables are converted, and the constructor flag tells MyParagraph and MyTable
    ''' whether the element comes from the header.
    ''' </summary>
    Public Function GetDocumentAsHTML() As String
        Dim retVal As String = ""
        Try
            Log("processing HeaderPart: begin")
            ' Only the first header part is exported, even if the document has several.
            Dim docHeader As HeaderPart = environment.document.MainDocumentPart.HeaderParts.FirstOrDefault
            If Not (docHeader Is Nothing) Then
                Log("header.RootElement.ChildElements.Count:" + docHeader.RootElement.ChildElements.Count.ToString)
                For Each currentChildElement As OpenXmlElement In docHeader.RootElement.ChildElements
                    Log(">:" + TypeName(currentChildElement))
                    If TypeOf currentChildElement Is DocumentFormat.OpenXml.Wordprocessing.Paragraph Then
                        Dim currentParagraphHTML As String = New MyParagraph(environment, currentChildElement, True).GetAsHTML(True)
                        Log("currentParagraphHTML:" + currentParagraphHTML)
                        retVal += currentParagraphHTML

                    ElseIf TypeOf currentChildElement Is DocumentFormat.OpenXml.Wordprocessing.Table Then
                        Dim currentTableHTML As String = New MyTable(environment, currentChildElement, True).GetAsHTML(True)
                        retVal += currentTableHTML
                    End If
                Next
            End If
            Log("processing HeaderPart: end")

            ' The root's first child is taken to be the body; elements of other kinds, such as
            ' section properties, are skipped.
            For Each currentChildElement As OpenXmlElement In environment.document.MainDocumentPart.RootElement.FirstChild.ChildElements
                If TypeOf currentChildElement Is DocumentFormat.OpenXml.Wordprocessing.Paragraph Then
                    Dim currentParagraphHTML As String = New MyParagraph(environment, currentChildElement, False).GetAsHTML(True)
                    Log("currentParagraphHTML:" + currentParagraphHTML)
                    retVal += currentParagraphHTML
                ElseIf TypeOf currentChildElement Is DocumentFormat.OpenXml.Wordprocessing.Table Then
                    Dim currentTableHTML As String = New MyTable(environment, currentChildElement, False).GetAsHTML(True)
                    retVal += currentTableHTML
                End If
            Next

        Catch ex As Exception
            Log("method ProcessingWord.GetDocumentAsHTML exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Each call builds a new wrapper over the current environment.
    ''' </summary>
    Public Function GetBookmarksListObject() As MyBookmarksList
        Return New MyBookmarksList(environment)
    End Function
    Public Function GetParagraphsListObject() As MyParagraphsList
        Return New MyParagraphsList(environment)
    End Function
#End Region

#Region "Serialize/Deserialize JSON"
    ''' <summary>
    ''' Serializes with the object's runtime type; on failure it logs and returns an empty string,
    ''' which the caller cannot tell apart from empty output.
    ''' </summary>
    Public Function SerializeJson(ByRef obj As IDictionary(Of String, IDictionary(Of String, String))) As String
        Dim retVal As String = ""
        Try
            Dim ser As New DataContractJsonSerializer(obj.GetType)
            Dim ms As New MemoryStream()

            ser.WriteObject(ms, obj)

            ' The serializer writes UTF-8, so the bytes are decoded as UTF-8 to get the JSON text.
            retVal = System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            Log("SerializeJson exception: " + ex.Message)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Unlike the other methods this one has no handler, so malformed JSON raises an exception in
    ''' the caller.
    ''' </summary>
    Public Function DeserializeJson(ByVal json As String) As IDictionary(Of String, IDictionary(Of String, String))
        ' The string is passed as UTF-16 bytes, and the JSON reader detects that encoding itself.
        Dim ms As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(json))

        Dim obj As IDictionary(Of String, IDictionary(Of String, String))
        Dim ser As New DataContractJsonSerializer(GetType(Dictionary(Of String, IDictionary(Of String, String))))
        obj = DirectCast(ser.ReadObject(ms), IDictionary(Of String, IDictionary(Of String, String)))

        ms.Close()
        Return obj
    End Function
#End Region

#Region "Log"
    ''' <summary>
    ''' Because the header goes through Log, it is written only while debug mode is on, marking
    ''' where each session starts in the shared file.
    ''' </summary>
    Public Sub SetLogFilePath(ByVal parLogFilePath As String)
        logFilePath = parLogFilePath
        Log("***** DorneRen v. " + currentVersion + " *****")
    End Sub

    Public Sub SetDebugMode(ByVal parDebugMode As Boolean)
        bDebugMode = parDebugMode
    End Sub

    ''' <summary>
    ''' Appends one line with a timestamp per message; every error, including a missing or
    ''' unwritable path, is swallowed so that logging can never break a document operation.
    ''' </summary>
    Public Shared Sub Log(ByVal parMessage As String)
        Try
            If bDebugMode Then
                My.Computer.FileSystem.WriteAllText(logFilePath, Now + ": " + parMessage + vbCrLf, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Logs the element's type and the types of its direct children only, one level deep.
    ''' </summary>
    Public Shared Sub LogElementStructure(ByRef element As OpenXmlElement)
        Try
            Log("LogElementStructure [" + TypeName(element) + "]:")
            For Each currentChildElement As OpenXmlElement In element.ChildElements
                Log("#" + TypeName(currentChildElement))
            Next
        Catch ex As Exception
            Log("LogElementStructure exception: " + ex.Message)
        End Try
    End Sub

#End Region
End Class
