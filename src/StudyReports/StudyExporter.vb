' Builds report files for the loaded study from text templates in a folder under the application's
' startup path. ExportStudy walks every questionnaire set, questionnaire and section and merges
' each variable into one entry keyed by its name. ExportStudySummary walks only the section items
' and collects one row per matching question. Both render their entries by copying a row template
' and replacing its placeholders. Legal-value tables with more than 15 values are registered with
' a ReportTemplate as separate sheets during the walk, so its counts, lists and sheet files are
' read only after the walk ends. Both exports overwrite the file passed in and write further files
' into a project directory beside it.
Imports System.IO
Imports System.Text
Imports Localization2

Namespace StudyReports
    ''' <summary>
    ''' Each public export replaces ciaFile and reportTemplate at its start. dataTableName is not
    ''' reset, so it carries the last table name from one question to the next and from one call to
    ''' the next.
    ''' </summary>
    Public Class StudyExporter
        ''' <summary>
        ''' Scratch field shared by the traversal methods. getMacroInfo writes it ByRef, and
        ''' checkItem or addResponseRow reads it right after.
        ''' </summary>
        Private dataTableName As String
        ''' <summary>
        ''' Collects the sheets registered for long legal-value tables. It is recreated for each
        ''' export and read for counts, links, file entries and sheet files once the walk is done.
        ''' </summary>
        Private reportTemplate As ReportTemplate
        'Pfad zur cia Datei, die gespeichert werden soll.
        Private ciaFile As String

        ''' <summary>
        ''' This is evaluated on every access, so each read gives the current local time, formatted
        ''' with the format string from the table. Both exports read it once, when they fill the
        ''' main template.
        ''' </summary>
        Private ReadOnly Property getTimeStamp As String
            Get
                Return DateTime.Now.ToString(StringTable.TtA(3178))
            End Get
        End Property

        ''' <summary>
        ''' Derives the study name from ciaFile, so ciaFile must be set first. The result is the
        ''' text after the last TtA(3172), cut off before the last TtA(3222) when that marker
        ''' occurs. ExportStudy uses the same TtA(3172) entry to join the directory and the study
        ''' name.
        ''' </summary>
        Private ReadOnly Property getStudyName As String
            Get
                Dim studyName As String
                ' With the separator last found at index 10 and the marker at 20, the start is 11
                ' and the length is 20 - 10 - 1 = 9, so characters 11 to 19 are returned. If the
                ' marker's last occurrence comes before the separator's, the length is negative
                ' and Substring throws.
                If ciaFile.LastIndexOf(StringTable.TtA(3222)) >= 0 Then
                    studyName = ciaFile.Substring(ciaFile.LastIndexOf(StringTable.TtA(3172)) + 1, ciaFile.LastIndexOf(StringTable.TtA(3222)) - ciaFile.LastIndexOf(StringTable.TtA(3172)) - 1)
                Else
                    ' Without the marker, everything after the separator is returned. With no
                    ' separator either, LastIndexOf gives -1, the start becomes 0, and the whole
                    ' path is returned.
                    studyName = ciaFile.Substring(ciaFile.LastIndexOf(StringTable.TtA(3172)) + 1)
                End If
                Return studyName
            End Get
        End Property

        Private ReadOnly Property getUserName As String
            Get
                ' This is the account name of the process user, and it is inserted into the main
                ' template.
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
            ' Two table entries are matched exactly. The first maps to the fixed text TtA(3258),
            ' and the second returns the question's ScreenTemplate instead of a type. Any other
            ' type is lowercased, with TtA(3282) swapped for TtA(3302).
            Select Case dataType
                Case StringTable.TtA(3228)
                    returnValue = StringTable.TtA(3258)
                Case StringTable.TtA(3238)
                    returnValue = oQuestion.ScreenTemplate
                Case Else
                    returnValue = oQuestion.DataType.ToLower.Replace(StringTable.TtA(3282), StringTable.TtA(3302))
            End Select

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the legal values of a table as text, or the name of the sheet holding them if there are too many
        ''' </summary>
        Private Function getLegalValuesText(ByVal lvTable As BusinessObjects.LegalValuesTable) As String
            ' A null table gives an empty string. Otherwise the result is either the inline value
            ' list or a sheet name, never both.
            Dim valuesText As String = ""
            Dim sheetName As String = ""
            Dim counter As Integer = 1
            Dim baseName As String = ""

            If lvTable IsNot Nothing Then
                ' Sixteen or more values go to a separate sheet, and the returned text is that
                ' sheet's name. Fifteen or fewer are listed inline.
                If lvTable.LegalValues.Count > 15 Then
                    ' A name that GetSheetName already yields for this table is kept as it is.
                    ' Only when it is empty is a new one derived from lvTable.Name and passed to
                    ' AddSheet.
                    sheetName = reportTemplate.GetSheetName(lvTable)
                    If String.IsNullOrEmpty(sheetName) Then
                        ' Seven table-defined substrings are removed from the table name, and the
                        ' result is capped at 31 characters. If nothing is left, the fallback name
                        ' TtA(3386) is used.
                        sheetName = lvTable.Name.Replace(StringTable.TtA(3350), "").Replace(StringTable.TtA(3172), "").Replace(StringTable.TtA(3356), "").Replace(StringTable.TtA(3362), "").Replace(StringTable.TtA(3368), "").Replace(StringTable.TtA(3374), "").Replace(StringTable.TtA(3380), "")
                        If sheetName.Length > 31 Then
                            sheetName = sheetName.Substring(0, 31)
                        End If
                        If String.IsNullOrEmpty(sheetName) Then sheetName = StringTable.TtA(3386)
                        baseName = sheetName

                        ' Appends a running counter until HasSheet no longer reports the name. For
                        ' example, base "Visits" is tried as "Visits1", then "Visits2".
                        Do While reportTemplate.HasSheet(sheetName)
                            ' When the base already fills all 31 characters, it is shortened by
                            ' the counter's digit count so the result stays at 31. For example, a
                            ' 31-character base with counter 10 keeps 29 characters and then adds
                            ' 10. A shorter base gets the counter appended unchanged.
                            If baseName.Length = 31 Then
                                sheetName = baseName.Substring(0, 31 - counter.ToString.Length) & counter.ToString
                            Else
                                sheetName = baseName & counter.ToString
                            End If
                            counter += 1
                        Loop

                        reportTemplate.AddSheet(lvTable, sheetName)
                    End If
                    valuesText = sheetName
                Else
                    ' Each value is formatted from its text and value with TtA(3314) and is
                    ' followed by TtA(3344). update_gObj_with_currentItem uses that same entry to
                    ' separate locations.
                    For Each lvItem As BusinessObjects.LegalValueItem In lvTable.LegalValues
                        valuesText = valuesText & String.Format(StringTable.TtA(3314), lvItem.Text, lvItem.Value.ToString) & StringTable.TtA(3344)
                    Next
                    ' The last seven characters of the joined text are cut to remove what follows
                    ' the final item. A table with no values leaves the text empty, so the cut is
                    ' skipped.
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

            ' The walk goes up from cItem's parent, never from cItem itself, until it reaches a
            ' QuestionnaireSet. It records the names of the section, questionnaire and set it
            ' passes. tableName takes the DataTableName of the ancestor whose kind matches
            ' variableScope. If none matches, tableName and any name not found keep the values the
            ' caller passed in. The parent chain must reach a QuestionnaireSet, because otherwise
            ' the walk ends on Nothing and reads its Parent.
            If cItem IsNot Nothing Then
                actObject = cItem
                ' If cItem is itself a QuestionnaireSet, the loop body never runs and none of the
                ' outputs is assigned.
                Do Until TypeOf actObject Is BusinessObjects.QuestionnaireSet
                    actObject = actObject.Parent
                    If TypeOf actObject Is BusinessObjects.Section Then
                        sectionName = actObject.Name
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
                ' A null item clears all four outputs, unlike the walk, which leaves any output it
                ' does not find untouched.
                sectionName = ""
                questionnaireName = ""
                macroName = ""
                tableName = ""
            End If
        End Sub

        Private Function getEnumText(ByVal value As Integer, ByVal enumType As Type) As String
            ' Enum.GetName returns Nothing for a value the enum does not define, and Replace then
            ' throws NullReferenceException. Otherwise every TtA(3386) in the member name becomes
            ' TtA(3392).
            Return [Enum].GetName(enumType, value).Replace(StringTable.TtA(3386), StringTable.TtA(3392))
        End Function

        ''' <summary>
        ''' Checks item for entry Field check log
        ''' </summary>
        Private Function checkItem(ByVal oQuestion As BusinessObjects.Question, ByRef dictUsedVariables As Dictionary(Of String, ExportEntry), ByVal tableName As String, ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String) As Boolean
            Dim itemId As String
            Dim Item As ExportEntry
            Dim checkOK As Boolean

            ' There are three cases, chosen by ScreenTemplate compared in lowercase. The first
            ' template expands into one variable per legal value, the second into seven fixed
            ' derived variables, and any other template gives one variable under its own name. A
            ' key already in dictUsedVariables is never replaced; the current location and table
            ' are appended to it. So the first occurrence fixes the entry's type, text, legal
            ' values and range.
            If oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3398).ToLower Then

                ' If no legal-value table is named, this template adds nothing. Each generated key
                ' is VariableName followed by the value's ShortName; for example, variable V with
                ' short names a and b yields Va and Vb.
                If Not String.IsNullOrEmpty(oQuestion.LegalValueTable) Then
                    itemId = ""
                    For Each lvItem As BusinessObjects.LegalValueItem In BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable).LegalValues
                        itemId = oQuestion.VariableName & lvItem.ShortName
                        If dictUsedVariables.ContainsKey(itemId) Then
                            update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                        Else
                            Item = New ExportEntry
                            ' A new entry starts Tables with the prefix TtA(3418) and Locations
                            ' with the format TtA(3428). A later merge appends using other
                            ' entries, TtA(3966) and TtA(3914).
                            Item.Tables = StringTable.TtA(3418) & tableName
                            Item.DataType = StringTable.TtA(3258)
                            Item.LegalValues = ""
                            Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                            Item.Text = String.Format(StringTable.TtA(3468), oQuestion.GroupText, oQuestion.MainText, lvItem.Text)
                            Item.Range = ""
                            Item.VariableName = itemId
                            dictUsedVariables.Add(Item.VariableName, Item)
                        End If
                    Next
                End If
                ' This template returns False even when new entries were added.
                checkOK = False

            ElseIf oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3498).ToLower Then

                itemId = ""
                ' The seven blocks below follow one pattern: the key is VariableName plus a table
                ' suffix, each suffix has its own fixed data type and text, and there are no legal
                ' values or range. Blocks one, two, five and six use data type TtA(3538), blocks
                ' three and four use TtA(3302), and block seven uses TtA(3750).
                itemId = oQuestion.VariableName & StringTable.TtA(3522)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3538)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3556)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3580)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3538)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3596)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3620)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3302)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3630)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3648)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3302)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3658)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3676)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3538)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3688)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                itemId = oQuestion.VariableName & StringTable.TtA(3708)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3538)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3720)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                ' This suffix, TtA(3740), is also the last one addResponseRow appends for the same
                ' template. The other six suffixes there come from different table entries.
                itemId = oQuestion.VariableName & StringTable.TtA(3740)
                If dictUsedVariables.ContainsKey(itemId) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(itemId), tableName, macroName, questionnaireName, sectionName)
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = StringTable.TtA(3750)
                    Item.LegalValues = ""
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = StringTable.TtA(3768)
                    Item.Range = ""
                    Item.VariableName = itemId
                    dictUsedVariables.Add(Item.VariableName, Item)
                End If

                ' As with the first template, False is returned even when new keys were added.
                checkOK = False

            Else

                ' Only this branch can return True, and only for a new variable name. A repeated
                ' name is merged and returns False.
                If dictUsedVariables.ContainsKey(oQuestion.VariableName) Then
                    update_gObj_with_currentItem(oQuestion, dictUsedVariables(oQuestion.VariableName), tableName, macroName, questionnaireName, sectionName)
                    checkOK = False
                Else
                    Item = New ExportEntry
                    Item.Tables = StringTable.TtA(3418) & tableName
                    Item.DataType = getDataTypeText(oQuestion)
                    ' Legal values are looked up by table name. getLegalValuesText gives an empty
                    ' string when the lookup yields Nothing, and it may register a sheet as a side
                    ' effect.
                    Item.LegalValues = getLegalValuesText(BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable))
                    Item.Locations = String.Format(StringTable.TtA(3428), macroName, questionnaireName, sectionName, oQuestion.Number)
                    Item.Text = String.Format(StringTable.TtA(3786), oQuestion.GroupText, oQuestion.MainText)
                    ' The range format depends on which bounds are set: minimum only uses
                    ' TtA(3804), maximum only TtA(3830), and both use TtA(3856). With neither
                    ' bound, Range is not assigned here.
                    If Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) Or Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                        If String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) Then
                            Item.Range = String.Format(StringTable.TtA(3804), oQuestion.AbsoluteMinimum)
                        ElseIf String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                            Item.Range = String.Format(StringTable.TtA(3830), oQuestion.AbsoluteMaximum)
                        Else
                            Item.Range = String.Format(StringTable.TtA(3856), oQuestion.AbsoluteMinimum, oQuestion.AbsoluteMaximum)
                        End If
                    End If
                    Item.VariableName = oQuestion.VariableName
                    dictUsedVariables.Add(Item.VariableName, Item)
                    checkOK = True
                End If

            End If

            Return checkOK
        End Function

        ''' <summary>
        ''' Updates a given dictionary Entry for the cia check log file with information from template
        ''' </summary>
        Private Sub update_gObj_with_currentItem(ByVal oQuestion As BusinessObjects.Question, ByVal item As ExportEntry, ByVal tableName As String, ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String)
            ' Locations are joined with TtA(3344) and Tables with TtA(3966). Repeated table names
            ' are not collapsed, so a variable seen three times in one table lists that table
            ' three times after the prefix.
            item.Locations &= StringTable.TtA(3344) & String.Format(StringTable.TtA(3914), macroName, questionnaireName, sectionName, oQuestion.Number)
            item.Tables &= StringTable.TtA(3966) & tableName
        End Sub

        Private Function getCheckTable(ByVal dictUsedVariables As Dictionary(Of String, ExportEntry)) As String
            ' One row per entry is rendered by copying the row template TtA(3990) and replacing
            ' each placeholder with the matching field. Rows follow the dictionary's enumeration
            ' order. A field that is Nothing turns its placeholder into empty text, since
            ' StringBuilder.Replace treats a null replacement as empty.
            Dim strFieldCheckTable As New StringBuilder
            Dim stbRow As StringBuilder

            For Each Item As ExportEntry In dictUsedVariables.Values
                stbRow = New StringBuilder
                stbRow.Append(StringTable.TtA(3990))
                stbRow = stbRow.Replace(StringTable.TtA(5208), Item.VariableName)
                stbRow = stbRow.Replace(StringTable.TtA(5240), Item.Text)
                stbRow = stbRow.Replace(StringTable.TtA(5264), Item.DataType)
                stbRow = stbRow.Replace(StringTable.TtA(5288), Item.LegalValues)
                stbRow = stbRow.Replace(StringTable.TtA(5316), Item.Range)
                stbRow = stbRow.Replace(StringTable.TtA(5334), Item.Locations)
                stbRow = stbRow.Replace(StringTable.TtA(5358), Item.Tables)
                strFieldCheckTable.Append(stbRow)
            Next

            Return strFieldCheckTable.ToString
        End Function

        ''' <summary>
        ''' checks item for cia module
        ''' </summary>
        Private Sub checkItems(ByVal cItem As BusinessObjects.SectionItem, ByRef dictUsedVariables As Dictionary(Of String, ExportEntry))
            Dim macroName As String
            Dim questionnaireName As String
            Dim sectionName As String
            Dim oQuestion As BusinessObjects.Question

            macroName = ""
            questionnaireName = ""
            sectionName = ""

            ' Check points are expanded recursively into their section items, questions are
            ' handled, and other item kinds are skipped. The name locals are reset to empty on
            ' every call, so a question with no Section ancestor records an empty section name.
            If TypeOf cItem Is BusinessObjects.CheckPoint Then

                For Each actPoint As BusinessObjects.SectionItem In CType(cItem, BusinessObjects.CheckPoint).SectionItems
                    checkItems(actPoint, dictUsedVariables)
                Next

            ElseIf TypeOf cItem Is BusinessObjects.Question Then
                oQuestion = CType(cItem, BusinessObjects.Question)

                'Nur Fragen, bei denen der Variablenname ausgefüllt wurde in die Liste aufnehmen.
                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then

                    ' Besides questions with a name, those with screen template TtA(5384) pass the
                    ' filter above even when the name is blank. getMacroInfo receives the question
                    ' itself, so its walk starts at the question's parent.
                    If oQuestion.Parent IsNot Nothing Then
                        ' dataTableName is the class field passed ByRef: getMacroInfo writes the
                        ' table for the question's scope into it, and checkItem reads it back. If
                        ' no ancestor matches the scope, the field keeps the value from the
                        ' previous question.
                        getMacroInfo(oQuestion, sectionName, questionnaireName, macroName, dataTableName, oQuestion.VariableScope)
                        checkItem(oQuestion, dictUsedVariables, dataTableName, macroName, questionnaireName, sectionName)
                    End If

                End If

            End If

        End Sub

        Private Sub checkVariables(ByVal list As List(Of BusinessObjects.Variable), ByRef dictUsedVariables As Dictionary(Of String, ExportEntry))
            Dim oQuestion As BusinessObjects.Question
            Dim macroName As String = ""
            Dim questionnaireName As String = ""
            Dim sectionName As String = ""

            ' Each variable is turned into a question and filtered as in checkItems. The name
            ' locals are declared outside the loop, so a name not found for one variable keeps the
            ' value found for the one before.
            For Each var As BusinessObjects.Variable In list
                oQuestion = var.ToQuestion()
                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then
                    If oQuestion.Parent IsNot Nothing Then
                        ' The parent is passed instead of the question, so getMacroInfo skips the
                        ' parent itself and starts its walk at the parent's parent.
                        getMacroInfo(oQuestion.Parent, sectionName, questionnaireName, macroName, dataTableName, oQuestion.VariableScope)
                        checkItem(oQuestion, dictUsedVariables, dataTableName, macroName, questionnaireName, sectionName)
                    End If
                End If
            Next
        End Sub

        Private Sub addResponseRow(ByVal oQuestion As BusinessObjects.Question, ByRef rows As List(Of ResponseRow), ByVal macroName As String, ByVal questionnaireName As String, ByVal sectionName As String, ByVal tableName As String)
            Dim row As ResponseRow

            ' One ResponseRow is built per question, with no merging, so a variable used by
            ' several questions yields several rows.
            row = New ResponseRow
            row.MacroName = macroName
            row.QuestionnaireName = questionnaireName
            row.SectionName = sectionName
            row.Number = oQuestion.Number
            row.LegalValues = getLegalValuesText(BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable))
            ' Required maps to one of two table entries, and VariableScope is written as the enum
            ' member's name.
            row.Required = If(oQuestion.Required, StringTable.TtA(5404), StringTable.TtA(5414))
            row.VariableScope = [Enum].GetName(GetType(BusinessObjects.VariableScopes), oQuestion.VariableScope)
            row.TableName = tableName
            row.Text = String.Format(StringTable.TtA(3786), oQuestion.GroupText, oQuestion.MainText)

            ' The variable names follow checkItem's expansion: one per legal value for the first
            ' template, a fixed set for the second, and otherwise the plain name.
            If oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3398).ToLower Then
                row.VariableNames = ""
                For Each lvItem As BusinessObjects.LegalValueItem In BusinessObjects.Study.GetLegalValuesByName(oQuestion.LegalValueTable).LegalValues
                    row.VariableNames &= oQuestion.VariableName & lvItem.ShortName & StringTable.TtA(5422)
                Next
                ' Each name is followed by TtA(5422), and removing the last six characters drops
                ' what follows the final name. A table with no values leaves the text empty, so
                ' the removal is skipped.
                If Not String.IsNullOrEmpty(row.VariableNames) Then row.VariableNames = row.VariableNames.Remove(row.VariableNames.Length - 6)
            ElseIf oQuestion.ScreenTemplate.ToLower = StringTable.TtA(3498).ToLower Then
                ' Seven derived names are concatenated in a fixed order, and nothing is inserted
                ' between them here.
                row.VariableNames = oQuestion.VariableName & StringTable.TtA(5440)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(5470)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(5500)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(5524)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(5548)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(5574)
                row.VariableNames &= oQuestion.VariableName & StringTable.TtA(3740)
            Else
                row.VariableNames = oQuestion.VariableName
            End If

            row.DataType = getDataTypeText(oQuestion)
            ' Same bound rules as in checkItem. With no bound set, Range is not assigned here.
            If Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.Range = String.Format(StringTable.TtA(3856), oQuestion.AbsoluteMinimum, oQuestion.AbsoluteMaximum)
            ElseIf String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And Not String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.Range = String.Format(StringTable.TtA(3804), oQuestion.AbsoluteMinimum)
            ElseIf Not String.IsNullOrEmpty(oQuestion.AbsoluteMaximum) And String.IsNullOrEmpty(oQuestion.AbsoluteMinimum) Then
                row.Range = String.Format(StringTable.TtA(3830), oQuestion.AbsoluteMaximum)
            End If

            rows.Add(row)
        End Sub

        Private Function getResponseTable(ByVal rows As List(Of ResponseRow)) As String
            Dim strResponseTable As New StringBuilder
            Dim stbRow As StringBuilder

            ' Rendering works as in getCheckTable, using the row template TtA(5600) and twelve
            ' fields. Rows come out in list order, which is traversal order. The range placeholder
            ' TtA(5316) is shared with the check table.
            For Each row As ResponseRow In rows
                stbRow = New StringBuilder
                stbRow.Append(StringTable.TtA(5600))
                stbRow = stbRow.Replace(StringTable.TtA(8104), row.MacroName)
                stbRow = stbRow.Replace(StringTable.TtA(8144), row.QuestionnaireName)
                stbRow = stbRow.Replace(StringTable.TtA(8178), row.SectionName)
                stbRow = stbRow.Replace(StringTable.TtA(8200), row.Number)
                stbRow = stbRow.Replace(StringTable.TtA(8238), row.VariableNames)
                stbRow = stbRow.Replace(StringTable.TtA(8272), row.Text)
                stbRow = stbRow.Replace(StringTable.TtA(8298), row.DataType)
                stbRow = stbRow.Replace(StringTable.TtA(5316), row.Range)
                stbRow = stbRow.Replace(StringTable.TtA(8324), row.LegalValues)
                stbRow = stbRow.Replace(StringTable.TtA(8354), row.Required)
                stbRow = stbRow.Replace(StringTable.TtA(8390), row.VariableScope)
                stbRow = stbRow.Replace(StringTable.TtA(8426), row.TableName)
                strResponseTable.Append(stbRow)
            Next

            Return strResponseTable.ToString
        End Function

        Private Sub collectResponseRows(ByVal cItem As BusinessObjects.SectionItem, ByRef rows As List(Of ResponseRow))
            Dim macroName As String
            Dim questionnaireName As String
            Dim sectionName As String
            Dim oQuestion As BusinessObjects.Question

            macroName = ""
            questionnaireName = ""
            sectionName = ""

            ' This mirrors checkItems, with the same recursion into check points and the same
            ' filter, but it appends rows instead of merging into a dictionary.
            If TypeOf cItem Is BusinessObjects.CheckPoint Then

                For Each actPoint As BusinessObjects.SectionItem In CType(cItem, BusinessObjects.CheckPoint).SectionItems
                    collectResponseRows(actPoint, rows)
                Next

            ElseIf TypeOf cItem Is BusinessObjects.Question Then
                oQuestion = CType(cItem, BusinessObjects.Question)

                If oQuestion IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(oQuestion.VariableName) AndAlso Not String.IsNullOrEmpty(oQuestion.VariableName.Trim)) Or oQuestion.ScreenTemplate.ToLower = StringTable.TtA(5384)) Then

                    If oQuestion.Parent IsNot Nothing Then
                        ' It uses the same shared dataTableName field, so an unmatched scope
                        ' carries over the previous question's table name.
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
            Dim dictUsedVariables As Dictionary(Of String, ExportEntry)
            Dim output As StringBuilder
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim strProjectDir As String
            Dim strTemplateDir As String

            ' This is set first because getStudyName reads ciaFile. Every later use of the study
            ' name derives it again from this path.
            Me.ciaFile = strCIAFile

            dictUsedVariables = New Dictionary(Of String, ExportEntry)
            ' Created before the traversal because getLegalValuesText calls GetSheetName, HasSheet
            ' and AddSheet on it. Everything read from it below therefore reflects those calls.
            Me.reportTemplate = New ReportTemplate(getStudyName)

            ' The project directory sits beside the input file and is built from its directory,
            ' the separator, the study name and the suffix TtA(8454). Templates are read from a
            ' folder under the application's startup path.
            strProjectDir = New FileInfo(strCIAFile).DirectoryName & StringTable.TtA(3172) & getStudyName & StringTable.TtA(8454)
            strTemplateDir = System.Windows.Forms.Application.StartupPath & StringTable.TtA(8470)

            ' Directory.CreateDirectory also creates any missing intermediate folders.
            If Not Directory.Exists(strProjectDir) Then
                Directory.CreateDirectory(strProjectDir)
            End If

            ' The visit order decides which location comes first for each variable: set variables,
            ' then each questionnaire's variables, then each section's variables followed by its
            ' items. The first visit fixes an entry's fields, and later visits only append
            ' locations and tables.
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
            ' The main template receives the study name, the user, the time stamp and the sheet
            ' data from reportTemplate. That sheet data is complete only because the walk above
            ' has already finished.
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8548))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8582), getUserName)
            output = output.Replace(StringTable.TtA(8606), getTimeStamp)
            ' The sheet count plus one is inserted.
            output = output.Replace(StringTable.TtA(8620), (Me.reportTemplate.SheetCount() + 1).ToString)
            output = output.Replace(StringTable.TtA(8642), Me.reportTemplate.TabScriptEntries())
            output = output.Replace(StringTable.TtA(8690), Me.reportTemplate.WorksheetEntries())
            output = output.Replace(StringTable.TtA(8734), Me.reportTemplate.SheetLinks())

            'Output Datei schreiben
            writer = New StreamWriter(Me.ciaFile, False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            ' The file list template is filled with reportTemplate's file entries and written into
            ' the project directory.
            reader = New StreamReader(strTemplateDir & StringTable.TtA(8770))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(8834), Me.reportTemplate.FileListEntries())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(8870), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            ' This template is copied without any placeholder replacement: its text is read in
            ' full and rewritten in UTF-8.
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
            ' The tab strip template is filled with the cells for every registered sheet.
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9002))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9066), Me.reportTemplate.TabStripCells())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9102), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9132))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            ' getCheckTable renders the merged variable entries. The target name TtA(9246) is also
            ' the one ExportStudySummary writes its response table to, so each export replaces the
            ' other's output there.
            output = output.Replace(StringTable.TtA(9214), getCheckTable(dictUsedVariables))

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9246), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            ' Sheet files are written last, once every sheet has been registered during the walk.
            ' This call receives both the project directory and the template directory.
            Me.reportTemplate.WriteSheets(strProjectDir, strTemplateDir)
        End Sub

        ''' <summary>
        ''' Writes the overview of all questions of the study with their answer possibilities
        ''' </summary>
        ''' <param name="strCIAFile"></param>
        ''' <remarks></remarks>
        Public Sub ExportStudySummary(ByVal strCIAFile As String)
            Dim rows As List(Of ResponseRow)
            Dim output As StringBuilder
            Dim reader As StreamReader
            Dim writer As StreamWriter
            Dim strProjectDir As String
            Dim strTemplateDir As String

            ' This runs step for step like ExportStudy with two differences: the walk visits only
            ' section items, not variable lists, and the last template produces the response
            ' table.
            Me.ciaFile = strCIAFile

            rows = New List(Of ResponseRow)
            ' A fresh ReportTemplate is created for each call, and addResponseRow registers sheets
            ' in it through getLegalValuesText during the walk.
            Me.reportTemplate = New ReportTemplate(getStudyName)

            strProjectDir = New FileInfo(strCIAFile).DirectoryName & StringTable.TtA(3172) & getStudyName & StringTable.TtA(8454)
            strTemplateDir = System.Windows.Forms.Application.StartupPath & StringTable.TtA(8470)

            If Not Directory.Exists(strProjectDir) Then
                Directory.CreateDirectory(strProjectDir)
            End If

            ' Rows appear in walk order, one per matching question, with check points expanded in
            ' place.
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
            output = output.Replace(StringTable.TtA(8620), (Me.reportTemplate.SheetCount() + 1).ToString)
            output = output.Replace(StringTable.TtA(8642), Me.reportTemplate.TabScriptEntries())
            output = output.Replace(StringTable.TtA(8690), Me.reportTemplate.WorksheetEntries())
            output = output.Replace(StringTable.TtA(8734), Me.reportTemplate.SheetLinks())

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
            output = output.Replace(StringTable.TtA(8834), Me.reportTemplate.FileListEntries())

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
            output = output.Replace(StringTable.TtA(9066), Me.reportTemplate.TabStripCells())

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9102), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            output = New StringBuilder
            ' The response table template TtA(9276) takes the place of ExportStudy's check table
            ' template but is written to the same file name.
            reader = New StreamReader(strTemplateDir & StringTable.TtA(9276))
            output.Append(reader.ReadToEnd)
            reader.Close()

            output = output.Replace(StringTable.TtA(1756), getStudyName)
            output = output.Replace(StringTable.TtA(9358), getResponseTable(rows))

            writer = New StreamWriter(strProjectDir & StringTable.TtA(9246), False, Encoding.UTF8)
            writer.Write(output.ToString)
            writer.Flush()
            writer.Close()

            ' Sheet files are written only after the walk, when every long legal-value table has
            ' been registered.
            Me.reportTemplate.WriteSheets(strProjectDir, strTemplateDir)
        End Sub

    End Class
End Namespace
