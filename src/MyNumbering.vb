' Holds the levels and running counters of one Word numbering definition and renders list prefixes
' from them. The constructor finds the numbering instance by its id and follows its abstract
' numbering id. It then reads every level into three dictionaries keyed by level index:
' properties, next counter value and a started flag. GetNumberingPreffix reads those counters to
' fill the level text and, unless told not to, advances the requested level and resets the deeper
' ones. One object must therefore be reused across the paragraphs of a list for counting to
' continue.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class MyNumbering

    Public Shared NUM_LIST_MASK As String = "#NUM_LIST_COUNTER#"

    Private numberingInstance As NumberingInstance = Nothing
    Private numberingAbstract As AbstractNum = Nothing
    Private multiLevelType As String = ""
    Private numberingLevels As IDictionary(Of Integer, LevelProperties)
    ''' <summary>
    ''' Holds the value the next prefix at each level will show, not the last one shown; it starts
    ''' at the level's start value.
    ''' </summary>
    Private numberingLevelCounter As IDictionary(Of Integer, Integer)
    ''' <summary>
    ''' True once a prefix at that level has been issued since its last reset; GetNumberingPreffix
    ''' uses it to step ancestor counters back to the value already shown.
    ''' </summary>
    Private numberingLevelCounterStarted As IDictionary(Of Integer, Boolean)
    Private oldNumId As Integer = 0
    Private oldNumLevel As Integer = 0
    Private currentLevel As Integer = -1
    Private currentNumberCounter As IDictionary(Of Integer, Integer)
    Private document As WordprocessingDocument

    ''' <summary>
    ''' Any failure along the lookup chain is logged and leaves the level dictionaries empty, so
    ''' every later prefix request comes back as an empty string.
    ''' </summary>
    Public Sub New(ByRef parDocument As WordprocessingDocument, parNumberingId As Integer)
        document = parDocument
        numberingLevels = New Dictionary(Of Integer, LevelProperties)
        numberingLevelCounter = New Dictionary(Of Integer, Integer)
        numberingLevelCounterStarted = New Dictionary(Of Integer, Boolean)

        Try
            numberingInstance = GetNumberingInstance(parNumberingId)
            If Not numberingInstance Is Nothing Then
                ProcessingWord.Log("numberingInstance not Empty")
                numberingAbstract = GetAbstractNum(numberingInstance.AbstractNumId.Val)
                If Not numberingAbstract Is Nothing Then
                    ProcessingWord.Log("numberingAbstract not Empty")
                    ProcessingWord.LogElementStructure(numberingAbstract)


                    GetAbstractNumProperties(numberingAbstract)
                End If
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.New exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing in three cases: the document has no numbering part, no instance has the id
    ''' (First throws and the exception is logged), or an instance id met before the match does not
    ''' parse as an integer.
    ''' </summary>
    Public Function GetNumberingInstance(parNumberingId As Integer) As NumberingInstance
        Dim result As NumberingInstance = Nothing
        Try

            Dim tmpNumberingPart As NumberingDefinitionsPart = document.MainDocumentPart.NumberingDefinitionsPart
            If Not tmpNumberingPart Is Nothing Then
                ProcessingWord.Log("numbegingPart not empty")
                If Not tmpNumberingPart.Numbering Is Nothing Then
                    ProcessingWord.Log("Numbering not empty")
                    result = tmpNumberingPart.Numbering.Elements(Of NumberingInstance).Where(
                        Function(numInst As NumberingInstance)
                            Return Integer.Parse(numInst.NumberID.ToString()) = parNumberingId
                        End Function
                        ).First()
                End If
            End If


        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetNumberingInstance exception: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same lookup as GetNumberingInstance, but over abstract numbering definitions keyed by their
    ''' abstract numbering id; a missing match is logged and yields Nothing.
    ''' </summary>
    Public Function GetAbstractNum(parAbstractNumId As Integer) As AbstractNum
        Dim result As AbstractNum = Nothing
        Try

            Dim tmpNumberingPart As NumberingDefinitionsPart = document.MainDocumentPart.NumberingDefinitionsPart
            If Not tmpNumberingPart Is Nothing Then
                ProcessingWord.Log("numbegingPart not empty")
                If Not tmpNumberingPart.Numbering Is Nothing Then
                    ProcessingWord.Log("Numbering not empty")
                    result = tmpNumberingPart.Numbering.Elements(Of AbstractNum).Where(
                        Function(absNum As AbstractNum)
                            Return Integer.Parse(absNum.AbstractNumberId) = parAbstractNumId
                        End Function
                        ).First()
                End If
            End If


        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetAbstractNum exception: " & ex.Message)

        End Try
        Return result
    End Function

    ''' <summary>
    ''' A level missing its start value, format or text, or a repeated level index, throws here. The
    ''' levels read before it are kept and the rest are skipped. The multi-level type is optional.
    ''' </summary>
    Public Sub GetAbstractNumProperties(ByRef parAbstractNum As AbstractNum)
        Try
            If parAbstractNum.MultiLevelType IsNot Nothing Then multiLevelType = parAbstractNum.MultiLevelType.Val.ToString()
            ' Descendants walks the whole abstract definition, so every Level element in it is
            ' read. Each level starts with its counter at the start value and its flag not yet
            ' started.
            For Each lvl As Level In parAbstractNum.Descendants(Of Level)()

                Dim levelIndex As Integer = lvl.LevelIndex
                Dim levelProp As New LevelProperties
                levelProp.startNumberingValue = lvl.StartNumberingValue.Val
                levelProp.numberingFormat = lvl.NumberingFormat.Val.ToString()
                levelProp.levelText = lvl.LevelText.Val.ToString()
                levelProp.levelJustification = lvl.LevelJustification.ToString()
                numberingLevels.Add(levelIndex, levelProp)
                numberingLevelCounter.Add(levelIndex, levelProp.startNumberingValue)
                numberingLevelCounterStarted.Add(levelIndex, False)
            Next
        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetAbstractNumProperties exception: " & ex.Message)

        End Try
    End Sub

    Structure LevelProperties
        Dim startNumberingValue As Integer
        Dim numberingFormat As String
        Dim levelText As String
        Dim levelJustification As String
    End Structure

    ''' <summary>
    ''' Builds the prefix for a paragraph at parLevel from levels 0 through parLevel. Take two
    ''' decimal levels starting at 1, with texts "%1." and "%1.%2.". A level 0 call gives "1." and
    ''' moves its counter to 2. A level 1 call then shows 2 minus 1 for the started parent and 1 for
    ''' itself, giving "1.1.", and moves its counter to 2. Another level 1 call gives "1.2.". A
    ''' level 0 call then gives "2." and resets level 1 to 1. Passing parWithIncrement as False
    ''' reads the prefix without changing any counter.
    ''' </summary>
    Public Function GetNumberingPreffix(parLevel As Integer, Optional parWithIncrement As Boolean = True) As String
        Dim result = ""
        Dim tmpPreffixsList As IList(Of String) = New List(Of String)

        ProcessingWord.Log("* method GetNumberingPreffix * start * parLevel:" + parLevel.ToString())


        Try
            For iLevel As Integer = 0 To parLevel
                ProcessingWord.Log("iLevel:" & iLevel.ToString())

                Dim tmpLevelProp As LevelProperties = numberingLevels(iLevel)
                Dim tmpNumValue As Integer = numberingLevelCounter(iLevel)
                ' Ancestor counters already point past the number they last showed, so a started
                ' ancestor is shown one lower; the requested level is shown as is.
                If iLevel < parLevel And numberingLevelCounterStarted(iLevel) Then
                    tmpNumValue -= 1
                End If
                ProcessingWord.Log("get tmpLevelProp: ok")
                tmpPreffixsList.Add(GetLevelConterInCurrentFormat(tmpLevelProp.numberingFormat, tmpNumValue))
                ProcessingWord.Log("add to tmpPreffixsList: ok")
                If iLevel = parLevel Then
                    ProcessingWord.Log("final level")
                    If Not tmpLevelProp.levelText Is Nothing Then
                        ProcessingWord.Log("levelText not empty")
                        result = tmpLevelProp.levelText
                        For currentPlaceHolder = 0 To parLevel
                            ' Placeholders %1 to %n are replaced in order with the formatted
                            ' values of levels 0 to n-1. A missing level index throws earlier in
                            ' the loop, and the logged exception leaves the result empty.
                            result = Replace(result, "%" & (currentPlaceHolder + 1).ToString(), tmpPreffixsList(currentPlaceHolder))
                            ProcessingWord.Log("get preffix step[" & currentPlaceHolder.ToString() & "]:" & result)
                        Next
                    Else
                        result = ""
                    End If
                End If
            Next
            ProcessingWord.Log("result GetNumberingPreffix:" & result)
            If parWithIncrement Then
                ProcessingWord.Log("need increment")
                numberingLevelCounter(parLevel) += 1
                numberingLevelCounterStarted(parLevel) = True

                ' Deeper levels are taken as indices parLevel + 1 to Count - 1, so level keys are
                ' expected to run from 0 without gaps. A gap throws and is logged after the prefix
                ' is already built, so that prefix is still returned.
                For iLevel As Integer = parLevel + 1 To numberingLevels.Count() - 1
                    'Обнуление последующих уровней
                    numberingLevelCounter(iLevel) = numberingLevels(iLevel).startNumberingValue
                    numberingLevelCounterStarted(iLevel) = False
                    ProcessingWord.Log("restart level: " & iLevel.ToString())
                Next
            End If


        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetNumberingPreffix exception: " & ex.Message)
        End Try
        ProcessingWord.Log("* method GetNumberingPreffix * end")

        Return result
    End Function

    ''' <summary>
    ''' Format names are compared without regard to case. LowerRoman yields plain digits, Bullet
    ''' yields an HTML entity, and any unlisted format falls back to the decimal digits set on the
    ''' first line.
    ''' </summary>
    Public Function GetLevelConterInCurrentFormat(parFormat As String, parCounter As Integer) As String
        Dim result As String = parCounter.ToString()
        ProcessingWord.Log("GetLevelConterInCurrentFormat, parFormat:" & parFormat & ",parCounter:" & parCounter)
        Try
            Dim tmpFormat = parFormat.ToUpper()
            If tmpFormat = "None".ToUpper() Then
                result = ""
            ElseIf tmpFormat = "Decimal".ToUpper() Or tmpFormat = "LowerRoman".ToUpper() Then
                result = parCounter.ToString()
            ElseIf tmpFormat = "LowerLetter".ToUpper() Then
                result = GetNumberAsLetter(parCounter, "en", True)
            ElseIf tmpFormat = "russianLower".ToUpper() Then
                result = GetNumberAsLetter(parCounter, "ru", True)
            ElseIf tmpFormat = "UpperLetter".ToUpper() Then
                result = GetNumberAsLetter(parCounter, "en", False)
            ElseIf tmpFormat = "russianUpper".ToUpper() Then
                result = GetNumberAsLetter(parCounter, "ru", False)
            ElseIf tmpFormat = "Bullet".ToUpper() Then
                result = "&bull;"
            End If

            ProcessingWord.Log("GetLevelConterInCurrentFormat:" & result)

        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetLevelConterInCurrentFormat exception: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps 1 to the first letter of the chosen alphabet, so with "en" 1 gives "a" and 26 gives
    ''' "z". A number past the alphabet's length keeps "*". Zero or a negative number makes
    ''' Substring throw, which is logged and also leaves "*".
    ''' </summary>
    Public Function GetNumberAsLetter(parNumber As Int32, parLang As String, Optional parLower As Boolean = True) As String
        Dim result As String = "*"

        Try
            Dim sAlphabet As String = "abcdefghijklmnopqrstuvwxyz"
            If parLang = "ru" Then
                sAlphabet = "абвгдеёжзийклмнопрстуфхцчшщъыьэюя"
            End If

            If parNumber <= sAlphabet.Length Then
                result = sAlphabet.Substring(parNumber - 1, 1)
            End If

        Catch ex As Exception
            ProcessingWord.Log("MyNumbering.GetNumberAsLetter exception: " & ex.Message)
        End Try

        ' Uppercasing comes after the lookup and leaves "*" unchanged.
        If Not parLower Then
            result = result.ToUpper()
        End If
        Return result
    End Function

End Class
