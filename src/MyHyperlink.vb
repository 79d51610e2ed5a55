' Turns one Word hyperlink element into an HTML anchor. The link id is resolved through the
' relationships of the header part that owns the element, or of the main document part. The target
' is kept only if IsLinkTarget accepts it, and the text of the direct child runs is joined inside
' the anchor. The isInHeader flag set at construction picks which part is searched, so it has to
' match where the element really sits.
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class MyHyperlink

    Public hyperlink As DocumentFormat.OpenXml.Wordprocessing.Hyperlink = Nothing
    Public isInHeader As Boolean = False

    Public Sub New(ByRef parHyperlink As Hyperlink, parIsInHeader As Boolean)
        hyperlink = parHyperlink
        isInHeader = parIsInHeader

    End Sub

    ''' <summary>
    ''' Returns an empty string when the hyperlink has no direct Run children. If anything throws,
    ''' the exception is logged and whatever run text was gathered so far comes back without the
    ''' anchor wrapper.
    ''' </summary>
    Public Function GetAsHTML(ByRef document As DocumentFormat.OpenXml.Packaging.WordprocessingDocument)
        Dim result = ""

        ProcessingWord.Log("* method MyHypellink.GetAsHTML() * begin ")

        Try
            Dim style As String = ""
            Dim target As String = ""

            If Not hyperlink.Id Is Nothing Then
                ProcessingWord.Log("hyperlink.Id:" & hyperlink.Id.Value)
                Dim hyperlinkRel As DocumentFormat.OpenXml.Packaging.HyperlinkRelationship = Nothing
                If isInHeader Then
                    ProcessingWord.Log("isHeader")
                    ProcessingWord.Log("document.MainDocumentPart.HeaderParts:" & (document.MainDocumentPart.HeaderParts Is Nothing))
                    ' Only the header part that holds the hyperlink is searched. If that part lacks
                    ' the id, or the link is in no header, the link keeps its text without href.
                    Dim ownHeader As Header = hyperlink.Ancestors(Of Header)().FirstOrDefault()
                    If ownHeader IsNot Nothing Then
                        hyperlinkRel = ownHeader.HeaderPart.HyperlinkRelationships.Where(Function(hl As DocumentFormat.OpenXml.Packaging.HyperlinkRelationship) hl.Id = hyperlink.Id).FirstOrDefault()
                        ProcessingWord.Log("hyperlinkRel init 1")
                    End If
                Else
                    ProcessingWord.Log("not isHeader")
                    If Not document.MainDocumentPart.HyperlinkRelationships Is Nothing Then
                        hyperlinkRel =
                    document.MainDocumentPart.HyperlinkRelationships.Where(Function(hl As DocumentFormat.OpenXml.Packaging.HyperlinkRelationship) hl.Id = hyperlink.Id).FirstOrDefault()
                        ProcessingWord.Log("hyperlinkRel init 2")
                    End If

                End If
                If Not hyperlinkRel Is Nothing AndAlso IsLinkTarget(hyperlinkRel.Uri) Then
                    target = hyperlinkRel.Uri.ToString()
                End If
            End If
            ProcessingWord.Log("hlTarget:" & target)
            For Each hlRun As DocumentFormat.OpenXml.Wordprocessing.Run In hyperlink.Elements(Of Run)
                ' Only the first run whose CSS text is non-empty sets the anchor style; later runs
                ' add their text but not their formatting.
                If style = "" Then
                    style = (New MyTextStyle(hlRun.RunProperties)).GetAsCSSText()
                End If
                result &= (New MyRun(hlRun, False)).GetAsText()
            Next
            If result <> "" Then
                If style <> "" Then
                    style = "style=""" & style & """"
                End If
                If target <> "" Then
                    target = "href=""" & System.Net.WebUtility.HtmlEncode(target) & """"
                End If

                result = "<a " & target & " " & style & ">" & result & "</a>"

            End If

        Catch ex As Exception

            ProcessingWord.Log("method MyHyperlink.GetAsHTML() exception:" & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Relative URIs always pass. Absolute ones pass unless the lowercased scheme is javascript,
    ''' vbscript or data, so "mailto:x" passes and "JavaScript:x" does not.
    ''' </summary>
    Private Shared Function IsLinkTarget(parUri As System.Uri) As Boolean
        If Not parUri.IsAbsoluteUri Then
            Return True
        End If
        Dim scheme As String = parUri.Scheme.ToLowerInvariant()
        Return Not (scheme = "javascript" OrElse scheme = "vbscript" OrElse scheme = "data")
    End Function

End Class
