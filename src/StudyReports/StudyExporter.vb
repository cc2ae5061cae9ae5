Imports System.IO
Imports System.Text
Imports Localization2

Namespace StudyReports
    ''' <summary>
    ''' ciaFile and reportTemplate are replaced by each export call, while dataTableName carries
    ''' over. Because of this shared state, one instance must not run two exports at the same time.
    ''' </summary>
    Public Class StudyExporter
        Private dataTableName As String
        Private reportTemplate As KX.ReportTemplate
        'Pfad zur cia Datei, die gespeichert werden soll.
        Private ciaFile As String

        Private ReadOnly Property getTimeStamp As String
            Get
                ' Read on each access, so each export takes the current time when the placeholder
                ' is filled.
                Return DateTime.Now.ToString(StringTable.TtA(3178))
            End Get
        End Property

        Private ReadOnly Property getStudyName As String
            Get
                Dim studyName As String
                ' The name is the text after the last TtA(3172) and, when TtA(3222) occurs, before
                ' its last occurrence. Without TtA(3172), LastIndexOf gives -1, so the name starts
                ' at the first character. If the last TtA(3222) lies before the last TtA(3172),
                ' the length is negative and Substring throws. The name is recomputed from ciaFile
                ' on every access.
                If ciaFile.LastIndexOf(StringTable.TtA(3222)) >= 0 Then
                    studyName = ciaFile.Substring(ciaFile.LastIndexOf(StringTable.TtA(3172)) + 1, ciaFile.LastIndexOf(StringTable.TtA(3222)) - ciaFile.LastIndexOf(StringTable.TtA(3172)) - 1)
                Else
                    studyName = ciaFile.Substring(ciaFile.LastIndexOf(StringTable.TtA(3172)) + 1)
                End If
                Return studyName
            End Get
        End Property

        Private ReadOnly Property getUserName As String
            Get
                Return Environment.UserName
            End Get
        End Property

        ''' <summary>
        ''' Returns the data type text of a question
        ''' </summary>
        Private Function getDataTypeText(ByVal oQuestion As BusinessObjects.Question) As String
            Dim returnValue As String
            Dim dataType As String

            dataType = oQuestion.DataType
            Select Case dataType
                Case StringTable.TtA(3228)
                    returnValue = StringTable.TtA(3258)
                Case StringTable.TtA(3238)
                    ' For TtA(3238) the screen template name stands in for the data type.
                    returnValue = oQuestion.ScreenTemplate
                Case Else
                    ' Other data types are shown lower-cased, with TtA(3282) replaced by
                    ' TtA(3302).
                    returnValue = oQuestion.DataType.ToLower.Replace(StringTable.TtA(3282), StringTable.TtA(3302))
            End Select

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the legal values of a table as text, or the name of the sheet holding them if there are too many
        ''' </summary>
        Private Function getLegalValuesText(ByVal lvTable As BusinessObjects.LegalValuesTable) As String
            Dim valuesText As String = ""
            Dim sheetName As String = ""
            Dim counter As Integer = 1
            Dim baseName As String = ""

            ' A Nothing table yields an empty string.
            If lvTable IsNot Nothing Then
                ' Tables with 16 or more legal values are not listed inline, and the text becomes
                ' a sheet name instead. Exactly 15 values are still listed.
                If lvTable.LegalValues.Count > 15 Then
                    ' A name that V9m already yields for this table is kept as it is. Only when it
                    ' is empty is a new one derived from lvTable.Name and passed to u9F.
                    sheetName = CStr(reportTemplate.V9m(lvTable))
                    If String.IsNullOrEmpty(sheetName) Then
                        sheetName = lvTable.Name.Replace(StringTable.TtA(3350), "").Replace(StringTable.TtA(3172), "").Replace(StringTable.TtA(3356), "").Replace(StringTable.TtA(3362), "").Replace(StringTable.TtA(3368), "").Replace(StringTable.TtA(3374), "").Replace(StringTable.TtA(3380), "")
                        ' Sheet names are capped at 31 characters. The loop below uses this length
                        ' to decide whether to cut the base before appending the counter.
                        If sheetName.Length > 31 Then
                            sheetName = sheetName.Substring(0, 31)
                        End If
                        ' If stripping removed every character, TtA(3386) becomes the base, so the
                        ' sheet name is never empty.
                        If String.IsNullOrEmpty(sheetName) Then sheetName = StringTable.TtA(3386)
                        baseName = sheetName

                        ' Appends a running counter until U9j no longer reports the name. For
                        ' example, base "Visits" is tried as "Visits1", then "Visits2".
                        Do While reportTemplate.U9j(sheetName)
                            ' A base already at the 31-character limit is shortened by the
                            ' counter's digit count, so the result stays 31 long. With counter 1
                            ' it keeps 30 characters plus "1"; with counter 10 it keeps 29 plus
                            ' "10".
                            If baseName.Length = 31 Then
                                sheetName = baseName.Substring(0, 31 - counter.ToString.Length) & counter.ToString
                            Else
                                sheetName = baseName & counter.ToString
                            End If
                            counter += 1
                        Loop

                        reportTemplate.u9F(lvTable, sheetName)
                    End If
                    valuesText = sheetName
                Else
                    For Each lvItem As BusinessObjects.LegalValueItem In lvTable.LegalValues
                        ' Each value is followed by TtA(3344). The Substring below then shortens
                        ' the whole text by a fixed 7 characters.
                        valuesText = valuesText & String.Format(StringTable.TtA(3314), lvItem.Text, lvItem.Value.ToString) & StringTable.TtA(3344)
                    Next
                    If valuesText.Length > 0 Then valuesText = valuesText.Substring(0, valuesText.Length - 7)
                End If
            End If

            Return valuesText
        End Function

        ''' <summary>
        ''' Finds section, questionnaire and macro of an item and the data table of the given variable scope
        ''' </summary>
        Private Sub getMacroInfo(ByVal cItem As BusinessObjects.GenericObject, ByRef sectionName As String, ByRef questionnaireName As String, ByRef macroName As String, ByRef tableName As String, ByVal variableScope As BusinessObjects.VariableScopes)
            Dim actObject As BusinessObjects.GenericObject

            If cItem IsNot Nothing Then
                actObject = cItem
                ' The walk moves to the parent before testing its type, so cItem itself is never
                ' inspected and only its ancestors fill the names. If cItem is a QuestionnaireSet,
                ' nothing is set. Otherwise a QuestionnaireSet must be among its ancestors, or
                ' Parent eventually becomes Nothing and the next access raises a
                ' NullReferenceException.
                Do Until TypeOf actObject Is BusinessObjects.QuestionnaireSet
                    actObject = actObject.Parent
                    If TypeOf actObject Is BusinessObjects.Section Then
                        sectionName = actObject.Name
                        ' tableName is set only by the ancestor whose level equals variableScope.
                        ' With no match, the caller's previous value stays. Callers pass the
                        ' dataTableName field, so the table then carries over from the question
                        ' handled before.
                        If variableScope = BusinessObjects.VariableScopes.Section Then tableName = actObject.DataTableName
                    ElseIf TypeOf actObject Is BusinessObjects.Questionnaire Then
                        questionnaireName = actObject.Name
                        If variableScope = BusinessObjects.VariableScopes.Questionnaire Then tableName = actObject.DataTableName
                    ElseIf TypeOf actObject Is BusinessObjects.QuestionnaireSet Then
                        macroName = actObject.Name
                        If variableScope = BusinessObjects.VariableScopes.QuestionnaireSet Then tableName = actObject.DataTableName
                    End If
                Loop
            Else
                sectionName = ""
                questionnaireName = ""
                macroName = ""
                tableName = ""
            End If
        End Sub

        Private Function getEnumText(ByVal value As Integer, ByVal enumType As Type) As String
            ' [Enum].GetName returns Nothing for a value not defined in enumType, and Replace then
            ' raises a NullReferenceException.
            Return [Enum].GetName(enumType, value).Replace(StringTable.TtA(3386), StringTable.TtA(3392))
        End Function

        ''' <summary>
        ''' Checks item for entry Field check log
        ''' </summary>
        Private Function checkItem(ByVal oQuestion As BusinessObjects.Question, ByRef dictUsedVariables As Dictionary(Of String, jR.ExportEntry), ByVal tableName As String, ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String) As Boolean
            Dim itemId As String
            Dim Item As jR.ExportEntry
            Dim checkOK As Boolean

            ' There are three layouts. A TtA(3398) template gets one entry per legal value, and a
            ' TtA(3498) template gets seven fixed entries. Every other question gets one entry
            ' keyed by its variable name. Only a newly added entry in that last case returns True.
            If oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3398).ToLower Then

                If Not String.IsNullOrEmpty(oQuestion.LegalValueTable) Then
                    itemId = ""
                    For Each lvItem As BusinessObjects.LegalValueItem In BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable).LegalValues
                        ' The key is the variable name plus the value's ShortName. Two values with
                        ' the same ShortName share one entry, and the second only appends its
                        ' location.
                        itemId = oQuestion.VariableName & lvItem.ShortName
                        ' A key seen before keeps its first data type, text and range. Later
                        ' occurrences only add their location and table.
                        If dictUsedVariables.ContainsKey(itemId) Then
                            update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                        Else
                            Item = New jR.ExportEntry
                            Item.q98 = StringTable.TtA(3418) & tableName
                            Item.s91 = StringTable.TtA(3258)
                            Item.B9X = ""
                            Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                            Item.D9p = String.Format(StringTable.TtA(3468), oQuestion.GroupText, oQuestion.MainText, lvItem.Text)
                            Item.w9Y = ""
                            Item.X9Z = itemId
                            dictUsedVariables.Add(Item.X9Z, Item)
                        End If
                    Next
                End If
                ' Stays False even when new entries were added above.
                checkOK = False

            ElseIf oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3498).ToLower Then

                itemId = ""
                itemId = oQuestion.VariableName & StringTable.TtA(3522)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3538)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3556)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3580)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3538)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3596)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3620)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3302)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3630)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3648)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3302)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3658)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3676)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3538)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3688)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3708)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3538)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3720)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3740)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = StringTable.TtA(3750)
                    Item.B9X = ""
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = StringTable.TtA(3768)
                    Item.w9Y = ""
                    Item.X9Z = itemId
                    dictUsedVariables.Add(Item.X9Z, Item)
                End If

                checkOK = False

            Else

                If dictUsedVariables.ContainsKey(oQuestion.VariableName) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(oQuestion.VariableName), tableName, macroName, questionnaireName, sectionName)
                    checkOK = False
                Else
                    Item = New jR.ExportEntry
                    Item.q98 = StringTable.TtA(3418) & tableName
                    Item.s91 = getDataTypeText(oQuestion)
                    Item.B9X = getLegalValuesText(BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable))
                    Item.f9V = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.D9p = String.Format(StringTable.TtA(3786), oQuestion.GroupText, oQuestion.MainText)
                    ' The range format depends on which bounds are set: minimum only uses
                    ' TtA(3804), maximum only TtA(3830), and both use TtA(3856). With neither
                    ' bound, w9Y is not assigned here.
                    If Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) Or Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                        If String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) Then
                            Item.w9Y = String.Format(StringTable.TtA(3804), oQuestion.AbsoluteMinimum)
                        ElseIf String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                            Item.w9Y = String.Format(StringTable.TtA(3830), oQuestion.AbsoluteMaximum)
                        Else
                            Item.w9Y = String.Format(StringTable.TtA(3856), oQuestion.AbsoluteMinimum, oQuestion.AbsoluteMaximum)
                        End If
                    End If
                    Item.X9Z = oQuestion.VariableName
                    dictUsedVariables.Add(Item.X9Z, Item)
                    checkOK = True
                End If

            End If

            Return checkOK
        End Function

        ''' <summary>
        ''' Updates a given dictionary Entry for the cia check log file with information from template
        ''' </summary>
        Private Sub update_gObj_with_currentItem(ByVal oQuestion As BusinessObjects.Question, ByVal item As jR.ExportEntry, ByVal tableName As String, ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String)
            ' Appends with separators instead of replacing, so a variable used in several places
            ' lists every location and table in the order they were met. Later locations use
            ' TtA(3914), not the TtA(3428) of the first one.
            item.f9V &= StringTable.TtA(3344) & String.Format(StringTable.TtA(3914), macroName, questionnaireName, sectionName, oQuestion.Number)
            item.q98 &= StringTable.TtA(3966) & tableName
        End Sub

        Private Function getCheckTable(ByVal dictUsedVariables As Dictionary(Of String, jR.ExportEntry)) As String
            Dim strFieldCheckTable As New StringBuilder
            Dim stbRow As StringBuilder

            ' Rows follow the dictionary's enumeration order, which Dictionary(Of TKey, TValue)
            ' does not guarantee to be insertion order.
            For Each Item As jR.ExportEntry In dictUsedVariables.Values
                stbRow = New StringBuilder
                stbRow.Append(StringTable.TtA(3990))
                ' Placeholders are replaced one after another on the same builder. A field value
                ' that contains a later placeholder would therefore be substituted too.
                stbRow = stbRow.Replace(StringTable.TtA(5208), Item.X9Z)
                stbRow = stbRow.Replace(StringTable.TtA(5240), Item.D9p)
                stbRow = stbRow.Replace(StringTable.TtA(5264), Item.s91)
                stbRow = stbRow.Replace(StringTable.TtA(5288), Item.B9X)
                stbRow = stbRow.Replace(StringTable.TtA(5316), Item.w9Y)
                stbRow = stbRow.Replace(StringTable.TtA(5334), Item.f9V)
                stbRow = stbRow.Replace(StringTable.TtA(5358), Item.q98)
                strFieldCheckTable.Append(stbRow)
            Next

            Return strFieldCheckTable.ToString
        End Function

        ''' <summary>
        ''' checks item for cia module
        ''' </summary>
        Private Sub checkItems(ByVal cItem As BusinessObjects.SectionItem, ByRef dictUsedVariables As Dictionary(Of String, jR.ExportEntry))
            Dim macroName As String
            Dim questionnaireName As String
            Dim sectionName As String
            Dim oQuestion As BusinessObjects.Question

            ' The names are reset on every call, but the table goes through the dataTableName
            ' field, which keeps its last value between questions.
            macroName = ""
            questionnaireName = ""
            sectionName = ""

            If TypeOf cItem Is BusinessObjects.CheckPoint Then

                ' Check points only hold items, which are handled recursively with the same
                ' dictionary.
                For Each actPoint As BusinessObjects.SectionItem In CType(cItem, BusinessObjects.CheckPoint).SectionItems
                    checkItems(actPoint, dictUsedVariables)
                Next

            ElseIf TypeOf cItem Is BusinessObjects.Question Then
                oQuestion = CType(cItem, BusinessObjects.Question)

                'Nur Fragen, bei denen der Variablenname ausgefüllt wurde in die Liste aufnehmen.
                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then

                    If oQuestion.Parent IsNot Nothing Then
                        ' Starts at the question itself, so its own parent is the first level
                        ' examined.
                        getMacroInfo(oQuestion, sectionName, questionnaireName, macroName, dataTableName, oQuestion.VariableScope)
                        checkItem(oQuestion, dictUsedVariables, dataTableName, macroName, questionnaireName, sectionName)
                    End If

                End If

            End If

        End Sub

        Private Sub checkVariables(ByVal list As List(Of BusinessObjects.Variable), ByRef dictUsedVariables As Dictionary(Of String, jR.ExportEntry))
            Dim oQuestion As BusinessObjects.Question
            ' Declared once for the whole list, so a level not found for one variable keeps the
            ' name from the previous one.
            Dim macroName As String = ""
            Dim questionnaireName As String = ""
            Dim sectionName As String = ""

            For Each var As BusinessObjects.Variable In list
                oQuestion = var.ToQuestion()
                ' A Nothing from ToQuestion is skipped.
                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then
                    If oQuestion.Parent IsNot Nothing Then
                        ' The walk starts at the parent, and getMacroInfo never inspects its start
                        ' item, so the level that owns this variable list does not supply its own
                        ' name.
                        getMacroInfo(oQuestion.Parent, sectionName, questionnaireName, macroName, dataTableName, oQuestion.VariableScope)
                        checkItem(oQuestion, dictUsedVariables, dataTableName, macroName, questionnaireName, sectionName)
                    End If
                End If
            Next
        End Sub

        Private Sub addResponseRow(ByVal oQuestion As BusinessObjects.Question, ByRef rows As List(Of xN.ResponseRow), ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String, ByVal tableName As String)
            Dim row As xN.ResponseRow

            row = New xN.ResponseRow
            row.w9h = macroName
            row.w9K = questionnaireName
            row.q9b = sectionName
            row.f9E = oQuestion.Number
            row.q9x = getLegalValuesText(BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable))
            ' IIf returns Object, hence ToString.
            row.n9N = IIf(oQuestion.Required, StringTable.TtA(5404), StringTable.TtA(5414)).ToString
            row.L95 = [Enum].GetName(GetType(BusinessObjects.VariableScopes), oQuestion.VariableScope)
            row.N9R = tableName
            row.y9g = String.Format(StringTable.TtA(3786), oQuestion.GroupText, oQuestion.MainText)

            If oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3398).ToLower Then
                row.C9G = ""
                For Each lvItem As BusinessObjects.LegalValueItem In BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable).LegalValues
                    row.C9G &= oQuestion.VariableName & lvItem.ShortName & StringTable.TtA(5422)
                Next
                ' Drops a fixed 6 characters after the last name.
                If Not String.IsNullOrEmpty(row.C9G) Then row.C9G = row.C9G.Remove(row.C9G.Length - 6)
            ElseIf oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3498).ToLower Then
                ' These seven suffixes differ from the ones checkItem builds its keys with; only
                ' TtA(3740) is shared.
                row.C9G = oQuestion.VariableName & StringTable.TtA(5440)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(5470)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(5500)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(5524)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(5548)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(5574)
                row.C9G &= oQuestion.VariableName & StringTable.TtA(3740)
            Else
                row.C9G = oQuestion.VariableName
            End If

            row.E9L = getDataTypeText(oQuestion)
            ' Same bound rules as in checkItem. With no bound set, h9v is not assigned here.
            If Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.h9v = String.Format(StringTable.TtA(3856), oQuestion.AbsoluteMinimum, oQuestion.AbsoluteMaximum)
            ElseIf String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.h9v = String.Format(StringTable.TtA(3804), oQuestion.AbsoluteMinimum)
            ElseIf Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.h9v = String.Format(StringTable.TtA(3830), oQuestion.AbsoluteMaximum)
            End If

            rows.Add(row)
        End Sub

        Private Function getResponseTable(ByVal rows As List(Of xN.ResponseRow)) As String
            Dim strResponseTable As New StringBuilder
            Dim stbRow As StringBuilder

            For Each row As xN.ResponseRow In rows
                stbRow = New StringBuilder
                stbRow.Append(StringTable.TtA(5600))
                stbRow = stbRow.Replace(StringTable.TtA(8104), row.w9h)
                stbRow = stbRow.Replace(StringTable.TtA(8144), row.w9K)
                stbRow = stbRow.Replace(StringTable.TtA(8178), row.q9b)
                stbRow = stbRow.Replace(StringTable.TtA(8200), row.f9E)
                stbRow = stbRow.Replace(StringTable.TtA(8238), row.C9G)
                stbRow = stbRow.Replace(StringTable.TtA(8272), row.y9g)
                stbRow = stbRow.Replace(StringTable.TtA(8298), row.E9L)
                ' TtA(5316) is the same range placeholder as in the check table.
                stbRow = stbRow.Replace(StringTable.TtA(5316), row.h9v)
                stbRow = stbRow.Replace(StringTable.TtA(8324), row.q9x)
                stbRow = stbRow.Replace(StringTable.TtA(8354), row.n9N)
                stbRow = stbRow.Replace(StringTable.TtA(8390), row.L95)
                stbRow = stbRow.Replace(StringTable.TtA(8426), row.N9R)
                strResponseTable.Append(stbRow)
            Next

            Return strResponseTable.ToString
        End Function

        Private Sub collectResponseRows(ByVal cItem As BusinessObjects.SectionItem, ByRef rows As List(Of xN.ResponseRow))
            Dim macroName As String
            Dim questionnaireName As String
            Dim sectionName As String
            Dim oQuestion As BusinessObjects.Question

            macroName = ""
            questionnaireName = ""
            sectionName = ""

            If TypeOf cItem Is BusinessObjects.CheckPoint Then

                For Each actPoint As BusinessObjects.SectionItem In CType(cItem, BusinessObjects.CheckPoint).SectionItems
                    collectResponseRows(actPoint, rows)
                Next

            ElseIf TypeOf cItem Is BusinessObjects.Question Then
                oQuestion = CType(cItem, BusinessObjects.Question)

                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then

                    If oQuestion.Parent IsNot Nothing Then
                        getMacroInfo(oQuestion, sectionName, questionnaireName, macroName, dataTableName, oQuestion.VariableScope)
                        addResponseRow(oQuestion, rows, macroName, questionnaireName, sectionName, dataTableName)
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Prepares the LogFile with ClinicalStudyName and Timestamp
        ''' </summary>
        ''' <param name="strCIAFile"></param>
        ''' <remarks></remarks>
        Public Sub ExportStudy(ByVal strCIAFile As String)
            Dim dictUsedVariables As Dictionary(Of String, jR.ExportEntry)
            Dim output As StringBuilder
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim strProjectDir As String
            Dim strTemplateDir As String

            ' Must be set first, because getStudyName reads it for the template, the project
            ' folder and every placeholder below.
            Me.ciaFile = strCIAFile

            dictUsedVariables = New Dictionary(Of String, jR.ExportEntry)
            ' Created before the traversal because getLegalValuesText calls V9m, U9j and u9F on
            ' it. Everything read from it below therefore reflects those calls.
            Me.reportTemplate = New KX.ReportTemplate(getStudyName)

            ' The project folder sits beside the chosen file and is named after the study.
            ' CreateDirectory also creates missing parent folders.
            strProjectDir = New FileInfo(strCIAFile).DirectoryName & StringTable.TtA(3172) & getStudyName & StringTable.TtA(8454)
            ' Templates are read relative to the executable's folder, not the current directory.
            strTemplateDir = System.Windows.Forms.Application.StartupPath & StringTable.TtA(8470)

            If Not Directory.Exists(strProjectDir) Then
                Directory.CreateDirectory(strProjectDir)
            End If

            ' Order matters: the set's variables come first, then each questionnaire's variables
            ' and sections, and within a section its variables before its items. The first place a
            ' key is met defines its entry; later places only append locations.
            For Each macro As BusinessObjects.QuestionnaireSet In BusinessObjects.ContextClass.Study.QuestionnarieSets

                'Formular
                checkVariables(macro.Variables, dictUsedVariables)

                For Each oQuestionnaire As BusinessObjects.Questionnaire In macro.Questionnaires

                    'Datei
                    checkVariables(oQuestionnaire.Variables, dictUsedVariables)

                    'Modul
                    For Each oSct As BusinessObjects.Section In oQuestionnaire.Sections

                        checkVariables(oSct.Variables, dictUsedVariables)

                        For Each Item As BusinessObjects.SectionItem In oSct.SectionItems
                            checkItems(Item, dictUsedVariables)
                        Next

                    Next

                Next

            Next

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8548))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8582), getUserName)
            output = output.Replace(StringTable.TtA(8606), getTimeStamp)
            ' The value of Y9B plus one is inserted.
            output = output.Replace(StringTable.TtA(8620), (Me.reportTemplate.Y9B() + 1).ToString)
            output = output.Replace(StringTable.TtA(8642), Me.reportTemplate.S9c())
            output = output.Replace(StringTable.TtA(8690), Me.reportTemplate.H9u())
            output = output.Replace(StringTable.TtA(8734), Me.reportTemplate.g9s())

            'Output Datei schreiben
            writer = New StreamWriter(Me.ciaFile, False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8770))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8834), Me.reportTemplate.J9d())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(8870), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            ' This template is copied without any replacement.
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8900))
            Try
                writer = New StreamWriter(strProjectDir & StringTable.TtA(8968), False, Encoding.UTF8)
                writer.Write(reader.ReadToEnd)
            Finally
                reader.Close()
            End Try
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9002))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9066), Me.reportTemplate.e9q())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9102), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9132))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9214), getCheckTable(dictUsedVariables))

            ' ExportStudySummary writes the same file name, so whichever export runs last decides
            ' its content.
            writer = New StreamWriter(strProjectDir & StringTable.TtA(9246), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            ' Called last, after every file in the project folder has been written.
            Me.reportTemplate.J9D(strProjectDir, strTemplateDir)
        End Sub

        ''' <summary>
        ''' Writes the overview of all questions of the study with their answer possibilities
        ''' </summary>
        ''' <param name="strCIAFile"></param>
        ''' <remarks></remarks>
        Public Sub ExportStudySummary(ByVal strCIAFile As String)
            Dim rows As List(Of xN.ResponseRow)
            Dim output As StringBuilder
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim strProjectDir As String
            Dim strTemplateDir As String

            Me.ciaFile = strCIAFile

            rows = New List(Of xN.ResponseRow)
            Me.reportTemplate = New KX.ReportTemplate(getStudyName)

            strProjectDir = New FileInfo(strCIAFile).DirectoryName & StringTable.TtA(3172) & getStudyName & StringTable.TtA(8454)
            strTemplateDir = System.Windows.Forms.Application.StartupPath & StringTable.TtA(8470)

            If Not Directory.Exists(strProjectDir) Then
                Directory.CreateDirectory(strProjectDir)
            End If

            ' Only section items are visited. The variable lists of sets, questionnaires and
            ' sections are not part of the summary.
            For Each macro As BusinessObjects.QuestionnaireSet In BusinessObjects.ContextClass.Study.QuestionnarieSets
                For Each oQuestionnaire As BusinessObjects.Questionnaire In macro.Questionnaires
                    For Each oSct As BusinessObjects.Section In oQuestionnaire.Sections
                        For Each Item As BusinessObjects.SectionItem In oSct.SectionItems
                            collectResponseRows(Item, rows)
                        Next
                    Next
                Next
            Next

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8548))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8582), getUserName)
            output = output.Replace(StringTable.TtA(8606), getTimeStamp)
            output = output.Replace(StringTable.TtA(8620), (Me.reportTemplate.Y9B() + 1).ToString)
            output = output.Replace(StringTable.TtA(8642), Me.reportTemplate.S9c())
            output = output.Replace(StringTable.TtA(8690), Me.reportTemplate.H9u())
            output = output.Replace(StringTable.TtA(8734), Me.reportTemplate.g9s())

            'Output Datei schreiben
            writer = New StreamWriter(Me.ciaFile, False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8770))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8834), Me.reportTemplate.J9d())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(8870), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            reader = New StreamReader(strTemplateDir & StringTable.TtA(8900))
            Try
                writer = New StreamWriter(strProjectDir & StringTable.TtA(8968), False, Encoding.UTF8)
                writer.Write(reader.ReadToEnd)
            Finally
                reader.Close()
            End Try
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9002))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9066), Me.reportTemplate.e9q())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9102), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9276))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9358), getResponseTable(rows))

            ' Same output name as the check table in ExportStudy; each run replaces the other's
            ' file.
            writer = New StreamWriter(strProjectDir & StringTable.TtA(9246), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            Me.reportTemplate.J9D(strProjectDir, strTemplateDir)
        End Sub

    End Class
End Namespace
