' COM-exposed entry point that opens a copy of a spreadsheet template, hands out MyWorkSheet
' wrappers over it, and then saves and closes it. The expected order is OpenDocument, then
' worksheet lookups and edits, then SaveDocument or SaveDocumentToResponse, then CloseDocument.
' Each of these returns an empty string on success or an Errors code, and exceptions are logged
' instead of thrown. The open package lives in one instance field shared by every wrapper handed
' out. The log path and debug switch are Shared, so every instance and the worksheet classes write
' to the same log.
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' ComClass publishes the class, its interface and its events to COM under the three GUID constants
''' below; changing them breaks existing COM registrations.
''' </summary>
<ComClass(ProcessingExcel.ClassId, ProcessingExcel.InterfaceId, ProcessingExcel.EventsId)>
Public Class ProcessingExcel

    Public Const ClassId As String = "78e02406-b705-4127-949b-26c0d10e9531"
    Public Const InterfaceId As String = "788b69bd-8425-48ab-8aaa-85019e460801"
    Public Const EventsId As String = "7807514e-5312-4d21-a073-5ca703dda611"

    'version 
    Private Const currentVersion As String = "3.1.6 (excel) / 29.04.2020"

    'excel document 
    Private documentExcel As SpreadsheetDocument

    ''' <summary>
    ''' Shared and on by default, so Log writes from the first call; SetDebugMode changes it for all
    ''' instances.
    ''' </summary>
    Public Shared bDebugMode As Boolean = True
    ''' <summary>
    ''' Unset until SetLogFilePath runs; Log calls before then fail silently inside Log's Try.
    ''' </summary>
    Public Shared logFilePath As String

    '---- variabile testing-stream
    Private bStreamLoadSave As Boolean = False
    ''' <summary>
    ''' Holds the whole package only when OpenDocument opens to stream; SaveDocumentToResponse reads
    ''' its bytes.
    ''' </summary>
    Private ioStream As IO.MemoryStream
    '----

    ''' <summary>
    ''' Open excel template, maybe create a downloaded file and return the open document
    ''' </summary>
    ''' <param name="parTemplateFilePath">template file</param>
    ''' <param name="parDownloadFilePath">downloaded file</param>
    ''' <param name="errorDescription">error description, maybe</param>
    ''' <returns></returns>
    Public Function OpenDocument(parTemplateFilePath As String, parDownloadFilePath As String, ByRef errorDescription As String, Optional parSteramOpen As Boolean = False) As String
        ' Paths are compared case-insensitively. When they differ, any old download file is
        ' deleted and the template is copied to that path; when they are equal, the template
        ' itself is opened and edited in place. Returns ERR_006 when the copy left no file,
        ' ERR_007 when the template is missing and ERR_000 on any exception.
        Dim tmpRetFunc As String = ""

        Log("* method ProcessingExcel.OpenDocument * begin * pars: parTemplateFilePath=" & parTemplateFilePath & ", parDownloadFilePath=" & parDownloadFilePath &
            ", parSteramOpen=" & parSteramOpen.ToString)

        Try
            Dim bDeleteFileDownload As Boolean = False
            If bDeleteFileDownload Then
                If FileExists(parDownloadFilePath) Then
                    Try
                        FileIO.FileSystem.DeleteFile(parDownloadFilePath)

                    Catch ex As Exception
                        Log("OpenDocumentExcel exception: " + ex.Message)
                        errorDescription = ex.Message
                    End Try
                End If
            End If


            If UCase(parDownloadFilePath) <> UCase(parTemplateFilePath) Then
                ' If the delete fails, its message goes into errorDescription and the old file
                ' still exists, so no copy happens and that old file is opened.
                If FileExists(parDownloadFilePath) Then
                    Try
                        FileIO.FileSystem.DeleteFile(parDownloadFilePath)

                    Catch ex As Exception
                        Log("OpenDocumentExcel exception: " + ex.Message)
                        errorDescription = ex.Message
                    End Try
                End If

                If Not FileExists(parDownloadFilePath) Then 'evaluate params. and if it is necessary copy template to download 
                    If FileExists(parTemplateFilePath) Then
                        FileIO.FileSystem.CopyFile(parTemplateFilePath, parDownloadFilePath)

                        If Not FileExists(parDownloadFilePath) Then
                            tmpRetFunc = Errors.FunctionErrors.ERR_006_CANNOT_CREATE_FILE
                            Log(tmpRetFunc)
                            Return tmpRetFunc
                        End If
                    Else
                        tmpRetFunc = Errors.FunctionErrors.ERR_007_FILE_NOT_FOUND
                        Log(tmpRetFunc)
                        Return tmpRetFunc
                    End If
                End If
            End If

            'open documents (as named read/write)
            If Not parSteramOpen Then
                ' The package is opened editable from the download path, so changes land there
                ' rather than in the template, unless both paths name the same file.
                documentExcel = SpreadsheetDocument.Open(parDownloadFilePath, True)
                Log("OpenDocument (TO FILE) result: OK")
            Else
                'open to stream
                bStreamLoadSave = True

                ' Stream mode copies the download file's bytes into memory and opens the package
                ' on that stream, so later saves change the in-memory copy and not the file on
                ' disk.
                ioStream = New IO.MemoryStream()

                Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(parDownloadFilePath)

                ioStream.Write(fileBytes, 0, fileBytes.Length)

                documentExcel = SpreadsheetDocument.Open(ioStream, True)

                Log("OpenDocument (TO STREAM) result: OK")
            End If

        Catch ex As Exception
            tmpRetFunc = Errors.FunctionErrors.ERR_000_EXCEPTION

            Log("OpenDocument exception: " + ex.Message)
        End Try

        Log("* method ProcessingExcel.OpenDocument * end *")
        Return tmpRetFunc
    End Function

    ''' <summary>
    ''' Save document in download directory
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveDocument() As String
        ' CalculationProperties may be absent, which throws inside the inner Try; that error is
        ' only logged, so the save still runs.
        Dim tmpRetFunc As String = ""

        Try
            Try
                ' Asks the spreadsheet application to recalculate every formula when the file is
                ' opened, so stale cached formula results get replaced.
                documentExcel.WorkbookPart.Workbook.CalculationProperties.ForceFullCalculation = True
                documentExcel.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad = True
            Catch ex As Exception
                Log("SaveDocument (CalculationProperties) exception: " + ex.Message)
            End Try

            ' Saves only the workbook part's XML; with the SDK's default open settings, other
            ' changed parts are written out when CloseDocument closes the package.
            documentExcel.WorkbookPart.Workbook.Save()
            Log("SaveDocument result: OK")
        Catch ex As Exception
            tmpRetFunc = Errors.FunctionErrors.ERR_000_EXCEPTION

            Log("ProcessingExcel.SaveDocument exception: " + ex.Message)
        End Try

        Return tmpRetFunc
    End Function

    ''' <summary>
    ''' Save document to response with binary write
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveDocumentToResponse(ByRef response As Object) As String
        ' response is late-bound, so any object with a BinaryWrite method taking a byte array
        ' works. ioStream is set only when OpenDocument opened to stream; otherwise the ToArray
        ' call throws and ERR_000 is returned.
        Dim tmpRetFunc As String = ""

        Try
            Try
                ' Same recalculation flags as SaveDocument, with the same tolerance of missing
                ' CalculationProperties.
                documentExcel.WorkbookPart.Workbook.CalculationProperties.ForceFullCalculation = True
                documentExcel.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad = True
            Catch ex As Exception
                Log("SaveDocumentToResponse (CalculationProperties) exception: " + ex.Message)
            End Try

            ' Saving writes all parts into ioStream; reading the bytes before this gives an
            ' incomplete package. The document stays open until CloseDocument.
            documentExcel.Save()
            'se scrie din memory stream in reponse ioStream.ToArray()
            response.BinaryWrite(ioStream.ToArray())
            Log("write to response object:ok")

            Dim isSaveToStream As Boolean = False 'test - salvez start din memory stream dar scriu in response.BinaryWrite(stream.ToArray()) din alt memory stream
            '--------
            If isSaveToStream Then
                Dim stream As New IO.MemoryStream

                documentExcel.WorkbookPart.Workbook.Save(stream)
                Log("save to stream:ok")

                stream.Flush()
                Log("flush:ok")

                response.BinaryWrite(stream.ToArray())
                Log("write to response object:ok")

                ioStream.Close()
                stream.Close()
            End If
            '--------

            Log("SaveDocumentToResponse result: OK")
        Catch ex As Exception
            tmpRetFunc = Errors.FunctionErrors.ERR_000_EXCEPTION

            Log("ProcessingExcel.SaveDocumentToResponse exception: " + ex.Message)
        End Try

        Return tmpRetFunc
    End Function

    ''' <summary>
    ''' Close and dispose the open excel file
    ''' </summary>
    ''' <returns></returns>
    Public Function CloseDocument() As String
        ' Close releases the package. Setting the field to Nothing makes a second call throw and
        ' return ERR_000 instead of closing twice.
        Dim tmpRetFunc As String = ""

        Try
            documentExcel.Close()
            Log("CloseDocument result: OK")
            documentExcel = Nothing
        Catch ex As Exception
            tmpRetFunc = Errors.FunctionErrors.ERR_000_EXCEPTION

            Log("ProcessingExcel.CloseDocument exception: " + ex.Message)
        End Try

        Return tmpRetFunc
    End Function

    ''' <summary>
    ''' parWorkSheetNumber is zero-based and passed to MyWorkSheet's index constructor. Returns
    ''' Nothing with the wrapper's error text in parErrorDescription when the sheet cannot be
    ''' loaded. If construction itself throws, it returns Nothing and leaves parErrorDescription
    ''' untouched.
    ''' </summary>
    Public Function GetWorkSheetObjectByIndex(parWorkSheetNumber As Integer, ByRef parErrorDescription As String) As MyWorkSheet
        Dim tmpWorkSheet As MyWorkSheet = Nothing

        Try
            tmpWorkSheet = New MyWorkSheet(documentExcel, parWorkSheetNumber)

            If Not tmpWorkSheet.IsObjectInit() Then
                parErrorDescription = tmpWorkSheet.GetErrorDescription()
                tmpWorkSheet = Nothing
            End If
        Catch ex As Exception
            Log("ProcessingExcel.GetWorkSheetObjectByIndex exception: " + ex.Message)
        End Try

        Return tmpWorkSheet
    End Function

    ''' <summary>
    ''' Same contract as GetWorkSheetObjectByIndex, with the sheet looked up by name.
    ''' </summary>
    Public Function GetWorkSheetObjectByName(parWorkSheetName As String, ByRef parErrorDescription As String) As MyWorkSheet
        Dim tmpWorkSheet As MyWorkSheet = Nothing

        Try
            tmpWorkSheet = New MyWorkSheet(documentExcel, parWorkSheetName)

            If Not tmpWorkSheet.IsObjectInit() Then
                parErrorDescription = tmpWorkSheet.GetErrorDescription()
                tmpWorkSheet = Nothing
            End If
        Catch ex As Exception
            Log("ProcessingExcel.GetWorkSheetObjectByName exception: " + ex.Message)
        End Try

        Return tmpWorkSheet
    End Function

    ''' <summary>
    ''' Setting the path also writes a banner line with the version constant, provided debug mode is
    ''' on.
    ''' </summary>
    Public Sub SetLogFilePath(parLogFilePath As String)
        logFilePath = parLogFilePath

        Log("***** DorneRen v. " + currentVersion + " *****")
    End Sub

    ''' <summary>
    ''' Because the field is Shared, this switches logging for every instance and for the worksheet
    ''' classes that call Log.
    ''' </summary>
    Public Sub SetDebugMode(parDebugMode As Boolean)
        bDebugMode = parDebugMode
    End Sub

    ''' <summary>
    ''' Appends one timestamped line per call. Every exception, such as an unset or unwritable path,
    ''' is swallowed, so logging never changes a caller's result.
    ''' </summary>
    Public Shared Sub Log(parMessage As String)
        Try
            If bDebugMode Then
                My.Computer.FileSystem.WriteAllText(logFilePath, Now() & ": " & parMessage & vbNewLine, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Logs the element's type name and then one line per direct child; grandchildren are not
    ''' walked.
    ''' </summary>
    Public Shared Sub LogElementStructure(ByRef element As OpenXmlElement)
        Try
            Log("LogElementStructure [" & TypeName(element) & "]:")

            For Each tmpChildElement As OpenXmlElement In element.ChildElements
                Log("#" & TypeName(tmpChildElement))
            Next

        Catch ex As Exception
            Log("LogElementStructure exception: " + ex.Message)
        End Try
    End Sub
End Class
