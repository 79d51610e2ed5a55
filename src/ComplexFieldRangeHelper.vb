Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Collects the data of the range between a begin and end complex field start element inclusive.
''' This includes check boxes and controls controlled by check boxes.
''' </summary>
''' <remarks>
''' NOTE: data is collected when creating this class. So create it when the state you want is accurate. 
''' </remarks>
Public Class ComplexFieldRangeHelper

    ''' <summary>
    ''' Could a control, like a drop down list or check box, be within the range of this class instance?
    ''' </summary>
    ''' <param name="ocxValue">The ole control element.</param>
    ''' <returns></returns>
    ''' <remarks>This check relies on a suble detail about how the runs are ordered in an ole control.
    ''' </remarks>
    Public Shared Function IsControlWithinRange(ocxValue As OpenXmlElement, beginElement As FieldChar, endElement As FieldChar) As Boolean
        ' With no parent run, or a run without children, the control is treated as possibly within
        ' the range.
        Dim controlsOwnRun = ocxValue.Parent
        If ocxValue.Parent Is Nothing Then
            Return True
        End If
        If controlsOwnRun.HasChildren = False Then
            Return True
        End If
        'If all the children are before the start element..  The children should never be after the end element.
        For Each child In controlsOwnRun.ChildElements
            ' Returns at the first structured block met, even if the begin element comes later in
            ' the same run.
            If MySdtCreator.IsMySdt(child) = True Then
                'Not sure what to do about a sdt
                Return True
            End If
            ' True only when the begin element sits in the control's own run. Otherwise the
            ' control is after the start, which is what the tags care about.
            If child Is beginElement Then
                'No break here; returning is by design.
                Return True
            End If
        Next
        'So it's after start.. That's the part we care about for complex fields. The tags we create only care about the stuff after the start element.
        Return False
    End Function

    ''' <summary>
    ''' Create a <see cref="ComplexFieldRangeHelper"/> to collect the data about the contents of the complex field.
    ''' </summary>
    ''' <param name="begin">The begin field char start element. </param>
    ''' <param name="end">The end field char start element</param>
    ''' <remarks>The start element is inclusive while the end is not.</remarks>
    Public Sub New(begin As FieldChar, [end] As FieldChar, xml As OOXMLExaminer)
        ' Start and end must be set before mapping, because the data is collected once, here.
        Me.StartElement = begin
        Me.EndElement = [end]
        MapControles(begin, [end], xml)
    End Sub

    Private Sub MapControles(ByVal beginElement As FieldChar, ByVal endElement As FieldChar, xml As OOXMLExaminer)
        ' The walk runs backward from the end element, so the end element itself is examined as
        ' well as the begin element.
        Dim currentWordElement As OpenXmlElement = endElement
        Dim reachedBeginField As Boolean = False
        Dim linkedTextBlocks = FileOrganizer.UniqueObjectList(Of SdtType).Create
        ' The list holds the body's checkobxes that the walk meets in this range, and the ole
        ' containers found in it.
        Me.CheckBoxList = FileOrganizer.UniqueObjectList(Of FormCheckBox).Create
        While reachedBeginField = False
            If TypeOf currentWordElement Is SdtElement Then
                Dim mySdt = MySdtCreator.CollectSdtValues(currentWordElement)
                linkedTextBlocks.AddObjectToList(mySdt)
            End If
            If TypeOf currentWordElement Is Picture Then
                Me.Graphics = True
                'Added Drawing capture
            ElseIf TypeOf currentWordElement Is DocumentFormat.OpenXml.Drawing.Blip Then 'blip is pic
                Me.Graphics = True
            ElseIf FormCheckBox.IsLegacyCheckBox(currentWordElement) Then
                Me.CheckBoxList.AddObjectToList(xml.body.checkobxes.Find(Function(cb) cb.element Is currentWordElement))
            ElseIf TypeOf currentWordElement Is OpenXmlUnknownElement Then
                ' The walk is backward, so OleControlValue holds the container closest to the end
                ' element.
                Dim foundElement = xml.document.GetOleElementContainer(currentWordElement)
                Me.CheckBoxList.AddObjectToList(foundElement)
                If Me.OleControlValue Is Nothing Then
                    Me.OleControlValue = foundElement
                End If
            End If

            ' The loop stops only when the current element is beginElement by reference, after
            ' that element has been examined.
            If currentWordElement Is beginElement Then
                reachedBeginField = True
            Else
                ' Reverse document order: the previous sibling's last descendant, or, at a first
                ' child, the parent.
                Dim previousElement = currentWordElement.PreviousSibling
                If previousElement Is Nothing Then
                    previousElement = currentWordElement.Parent
                End If
                While previousElement IsNot currentWordElement.Parent AndAlso previousElement.HasChildren
                    previousElement = previousElement.LastChild
                End While
                currentWordElement = previousElement
            End If
        End While

        ' SdtList is always set by the constructor. HasSingleCheckBoxAttachedToControl relies on
        ' this.
        Me.SdtList = linkedTextBlocks
    End Sub

    ''' <summary>
    ''' Return true if the range contains contains checkboxes or ole elements.
    ''' There is special treatment in GardaNia for merging form fields.
    ''' <see cref="GardaNiaFormFieldsTranslator.ConvertMultipleFormFieldsToCheckBoxGroup"/>
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ContainsCheckBoxesOrOleControls As Boolean
        Get
            Return CheckBoxList IsNot Nothing AndAlso CheckBoxList.HasItems
        End Get
    End Property

    Public CheckBoxList As FileOrganizer.UniqueObjectList(Of FormCheckBox)
    Public ReadOnly Property GetSingleCheckBoxAttachedToControl As FormCheckBox
        Get
            ' Throws unless there is exactly one checkbox and at least one structured block.
            If HasSingleCheckBoxAttachedToControl = False Then
                Throw New Exception("Don't call this unless HasSingleCheckBoxAttachedToControl returns true")
            End If
            Return Me.CheckBoxList.First
        End Get
    End Property

    Public ReadOnly Property GetSingleCheckBoxFirstAndFollowedByControl As FormCheckBox
        Get
            ' Has the same precondition, and also throws if the checkbox is not first of its
            ' group.
            Dim firstCheck = GetSingleCheckBoxAttachedToControl
            If firstCheck.IsFirstCheckBoxOfGroup = False Then
                Throw New Exception("GetSingleCheckBoxFirstAndFollowedByControl called, but the checkbox didn't think it was first.")
            End If
            Return firstCheck
        End Get
    End Property

    Public ReadOnly Property HasSingleCheckBoxAttachedToControl As Boolean
        Get
            Return Me.CheckBoxList IsNot Nothing AndAlso Me.CheckBoxList.Count = 1 AndAlso Me.SdtList.IsEmpty = False
        End Get
    End Property


    Public OleControlValue As OpenXmlElement
    Public SdtList As FileOrganizer.UniqueObjectList(Of SdtType)

    ''' <summary>
    ''' Start range element
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property StartElement As FieldChar
    Public Property EndElement As FieldChar


    ''' <summary>
    ''' Search back through the range for the first character run. Then get a list of the formatting from the run's
    ''' properties. Return a new run to the caller with those properties.
    ''' </summary>
    ''' <returns></returns>
    Public Function CreateFormattedRun() As Run
        ' Formatting comes from the run that contains StartElement. The new run's text is empty.
        Dim firstRun = DocumentStore.GetParentOfType(Of Run)(Me.StartElement)
        Dim runString As String = ""
        Dim style As New MyStyleDetail(Nothing)
        style.CreateFromRunPr(firstRun.RunProperties)
        Return OOXMLMaker.Create1RunParagraphBodyFromElementStyle(runString, style)
    End Function

    ''' <summary>
    ''' Is a graphic in the complex field or an ole graphic?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This is a result of MapControles</remarks>
    Public Property Graphics As Boolean

    ''' <summary>
    ''' Is the begin element immediately preceded by a paragraph start?
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Used to pick up "page numbers from the 1st paragraph" and set the document start page to that.
    ''' This field is used by Wizard Word for progress indicating fields (an old trick).</remarks>
    Public ReadOnly Property BeginsFirstParagraph As Boolean
        Get
            Dim run = DocumentStore.GetParentOfType(Of Run)(StartElement)
            Dim pg = DocumentStore.GetParentOfType(Of Paragraph)(run)
            ' Index 0 is the paragraph properties when they exist; without them the run must be
            ' child 0.
            Return run Is pg.ChildElements(If(pg.ParagraphProperties Is Nothing, 0, 1))
            'First (0) child is PPR, so (1) is First child is first run.
        End Get
    End Property


End Class
