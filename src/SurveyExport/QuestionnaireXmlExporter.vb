' Renders a study, questionnaire set, questionnaire, section or single section item as an
' XmlDocument, with every element and attribute name taken from StringTable.TtA lookups. Each
' public Export method copies its eight flags into Shared fields and calls CreateRootElement,
' which resets the document, the collected legal-value tables and the indent buffer. It then walks
' the object tree (study, sets, questionnaires, sections, items, with checkpoints recursing into
' their own items) and appends the result under the returned content element. Select-style
' questions record their legal-value tables, and CreateLegalValueTablesElement writes these as a
' sorted appendix after a version block, so it must run after the content is built. Indent text
' comes from DebugWriter, which grows and shrinks in matched pairs around each nested level.
' InitializeLabelLists must run before any export that shows label lists, and exports must not
' overlap because all state is Shared.
Imports BusinessObjects
Imports Localization2
Imports System.Xml

Namespace SurveyExport
''' <summary>
''' Holds no instance state. Every member is Shared, so the Export methods work on one document at a
''' time, and each call discards the previous call's document, table list and indent buffer.
''' </summary>
Public Class QuestionnaireXmlExporter
#Region "Fields"
    ''' <summary>
    ''' Xml Output
    ''' </summary>
    Private Shared XmlOutput As XmlDocument
    ''' <summary>
    ''' Legal-value tables met while building select-style answers. CreateRootElement empties it and
    ''' CreateLegalValueTablesElement turns it into the appendix, so it only holds tables from the
    ''' current export.
    ''' </summary>
    Private Shared GeneratedLegalTables As List(Of LegalValuesTable)
    ''' <summary>
    ''' Indent prefix. CreateDebugOutputStep adds one TtA(12914) step per nested level,
    ''' CleanDebugOutputStep removes one, and CreateIndentElement copies the current text into an
    ''' element. Its length is therefore the nesting depth times the step length.
    ''' </summary>
    Private Shared DebugWriter As System.Text.StringBuilder = New System.Text.StringBuilder("")
    ''' <summary>
    ''' The eight option fields are overwritten from the arguments of whichever Export method runs,
    ''' and they keep those values afterwards; the private builders read them directly instead of
    ''' taking parameters. This one gates the variables block of sets, questionnaires and sections,
    ''' together with HasVariables and a non-empty Variables list.
    ''' </summary>
    Private Shared IncludeVariablesOption As Boolean = False
    ''' <summary>
    ''' Adds variable-name text to question headers, to the seven-line block of the TtA(3498)
    ''' template and to each choice of the TtA(3398) template.
    ''' </summary>
    Private Shared DisplayInQuestionnaireOption As Boolean = False
    ''' <summary>
    ''' Adds each item's Value beside its text in select options and after each choice of the
    ''' TtA(12432) template.
    ''' </summary>
    Private Shared DisplayQuestionnaireOption As Boolean = False
    ''' <summary>
    ''' Read only in CreateCheckPoint, where it gates the condition line of a checkpoint.
    ''' </summary>
    Private Shared DisplaySectionOption As Boolean = False
    ''' <summary>
    ''' Gates the TtA(12150) heading and the label list shown at set, questionnaire and section
    ''' level.
    ''' </summary>
    Private Shared DisplaySectionItemsOption As Boolean = False
    ''' <summary>
    ''' Read by the three item builders, where it adds the GetItemPath text above each item.
    ''' </summary>
    Private Shared DisplayConditionOption As Boolean = False
    ''' <summary>
    ''' When False, items flagged Hidden are dropped from select options, choice lists and the
    ''' appendix tables alike.
    ''' </summary>
    Private Shared DisplayHiddenItemsOption As Boolean = False
    ''' <summary>
    ''' When True, CreateSection appends its link element after the section's items.
    ''' </summary>
    Private Shared IncludeLinksOption As Boolean = False
    ''' <summary>
    ''' Label lists filled by InitializeLabelLists and shown through CreateVariables when
    ''' DisplaySectionItemsOption is set; they stay Nothing until that method has run.
    ''' </summary>
    Private Shared SetInformationLabels As List(Of String)
    Private Shared QuestionnaireInformationLabels As List(Of String)
    Private Shared SectionInformationLabels As List(Of String)
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Füllen der Listen.
    ''' </summary>
    Public Shared Sub InitializeLabelLists()
        ' Replaces all three lists instead of clearing them, so repeated calls don't accumulate
        ' entries. The looked-up strings are captured at call time, so a later change to the
        ' string table needs another call.
        SetInformationLabels = New List(Of String)
        QuestionnaireInformationLabels = New List(Of String)
        SectionInformationLabels = New List(Of String)
        ' The set list gets 22 entries. The questionnaire and section lists below get 19 each.
        ' They differ from the set list in their second and third entries, and they lack
        ' TtA(10566), TtA(10608) and TtA(10636).
        SetInformationLabels.Add(StringTable.TtA(9924))
        SetInformationLabels.Add(StringTable.TtA(9946))
        SetInformationLabels.Add(StringTable.TtA(9976))
        SetInformationLabels.Add(StringTable.TtA(10022))
        SetInformationLabels.Add(StringTable.TtA(10052))
        SetInformationLabels.Add(StringTable.TtA(10082))
        SetInformationLabels.Add(StringTable.TtA(10118))
        SetInformationLabels.Add(StringTable.TtA(10144))
        SetInformationLabels.Add(StringTable.TtA(10180))
        SetInformationLabels.Add(StringTable.TtA(10216))
        SetInformationLabels.Add(StringTable.TtA(10252))
        SetInformationLabels.Add(StringTable.TtA(10294))
        SetInformationLabels.Add(StringTable.TtA(10326))
        SetInformationLabels.Add(StringTable.TtA(10368))
        SetInformationLabels.Add(StringTable.TtA(10406))
        SetInformationLabels.Add(StringTable.TtA(10444))
        SetInformationLabels.Add(StringTable.TtA(10488))
        SetInformationLabels.Add(StringTable.TtA(10522))
        SetInformationLabels.Add(StringTable.TtA(10566))
        SetInformationLabels.Add(StringTable.TtA(10608))
        SetInformationLabels.Add(StringTable.TtA(10636))
        SetInformationLabels.Add(StringTable.TtA(10662))
        ' Same nineteen indices, in the same order, as the section list that follows.
        QuestionnaireInformationLabels.Add(StringTable.TtA(9924))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10688))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10752))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10022))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10052))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10082))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10118))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10144))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10180))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10216))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10252))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10294))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10326))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10368))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10406))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10444))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10488))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10522))
        QuestionnaireInformationLabels.Add(StringTable.TtA(10662))
        SectionInformationLabels.Add(StringTable.TtA(9924))
        SectionInformationLabels.Add(StringTable.TtA(10688))
        SectionInformationLabels.Add(StringTable.TtA(10752))
        SectionInformationLabels.Add(StringTable.TtA(10022))
        SectionInformationLabels.Add(StringTable.TtA(10052))
        SectionInformationLabels.Add(StringTable.TtA(10082))
        SectionInformationLabels.Add(StringTable.TtA(10118))
        SectionInformationLabels.Add(StringTable.TtA(10144))
        SectionInformationLabels.Add(StringTable.TtA(10180))
        SectionInformationLabels.Add(StringTable.TtA(10216))
        SectionInformationLabels.Add(StringTable.TtA(10252))
        SectionInformationLabels.Add(StringTable.TtA(10294))
        SectionInformationLabels.Add(StringTable.TtA(10326))
        SectionInformationLabels.Add(StringTable.TtA(10368))
        SectionInformationLabels.Add(StringTable.TtA(10406))
        SectionInformationLabels.Add(StringTable.TtA(10444))
        SectionInformationLabels.Add(StringTable.TtA(10488))
        SectionInformationLabels.Add(StringTable.TtA(10522))
        SectionInformationLabels.Add(StringTable.TtA(10662))
    End Sub
    ''' <summary>
    ''' XmlDocument erzeugen.
    ''' </summary>
    Public Shared Function ExportStudy( _
                e As Study, _
                includeVariables As Boolean, _
                displayInQuestionnaire As Boolean, _
                displayQuestionnaire As Boolean, _
                displaySection As Boolean, _
                displaySectionItems As Boolean, _
                displayCondition As Boolean, _
                includeLinks As Boolean, _
                displayHiddenItems As Boolean) As XmlDocument
        ' Flags are stored before the root is created. The order doesn't matter because
        ' CreateRootElement reads no option field, although it does reset the document and the
        ' table list.
        IncludeVariablesOption = includeVariables
        DisplayInQuestionnaireOption = displayInQuestionnaire
        DisplayQuestionnaireOption = displayQuestionnaire
        DisplaySectionOption = displaySection
        DisplaySectionItemsOption = displaySectionItems
        DisplayConditionOption = displayCondition
        IncludeLinksOption = includeLinks
        DisplayHiddenItemsOption = displayHiddenItems
        ' CreateRootElement replaces XmlOutput and returns the content element inside the body, so
        ' everything below hangs off that element and not off the document root.
        Dim firstElement As XmlElement = CreateRootElement(e.Name)
        firstElement.AppendChild(CreateStudyElement(e))
        ' The appendix must come last because it reads GeneratedLegalTables, which
        ' CreateStudyElement fills while rendering select-style questions.
        firstElement.AppendChild(CreateLegalValueTablesElement())

        'Document erzeugen
        Return XmlOutput
    End Function
    ''' <summary>
    ''' XmlDocument erzeugen.
    ''' </summary>
    Public Shared Function ExportQuestionnaireSet( _
                e As QuestionnaireSet, _
                includeVariables As Boolean, _
                displayInQuestionnaire As Boolean, _
                displayQuestionnaire As Boolean, _
                displaySection As Boolean, _
                displaySectionItems As Boolean, _
                displayCondition As Boolean, _
                includeLinks As Boolean, _
                displayHiddenItems As Boolean) As XmlDocument
        ' Same sequence as ExportStudy but one level lower: the indent starts empty and the set
        ' heading uses level 2.
        Dim firstElement As XmlElement = CreateRootElement(e.Name)
        IncludeVariablesOption = includeVariables
        DisplayInQuestionnaireOption = displayInQuestionnaire
        DisplayQuestionnaireOption = displayQuestionnaire
        DisplaySectionOption = displaySection
        DisplaySectionItemsOption = displaySectionItems
        DisplayConditionOption = displayCondition
        IncludeLinksOption = includeLinks
        DisplayHiddenItemsOption = displayHiddenItems
        firstElement.AppendChild(CreateQuestionnaireSet(e))
        firstElement.AppendChild(CreateLegalValueTablesElement())

        'Document erzeugen
        Return XmlOutput
    End Function
    ''' <summary>
    ''' XmlDocument erzeugen.
    ''' </summary>
    Public Shared Function ExportQuestionnaire( _
                q As Questionnaire, _
                includeVariables As Boolean, _
                displayInQuestionnaire As Boolean, _
                displayQuestionnaire As Boolean, _
                displaySection As Boolean, _
                displaySectionItems As Boolean, _
                displayCondition As Boolean, _
                includeLinks As Boolean, _
                displayHiddenItems As Boolean) As XmlDocument
        ' Root first, then flags; either order works because the root builder reads no option. The
        ' questionnaire heading keeps level 3 even though it is the top object here.
        Dim firstElement As XmlElement = CreateRootElement(q.Name)
        IncludeVariablesOption = includeVariables
        DisplayInQuestionnaireOption = displayInQuestionnaire
        DisplayQuestionnaireOption = displayQuestionnaire
        DisplaySectionOption = displaySection
        DisplaySectionItemsOption = displaySectionItems
        DisplayConditionOption = displayCondition
        IncludeLinksOption = includeLinks
        DisplayHiddenItemsOption = displayHiddenItems
        firstElement.AppendChild(CreateQuestionnaire(q))
        firstElement.AppendChild(CreateLegalValueTablesElement())

        'Document erzeugen
        Return XmlOutput
    End Function
    ''' <summary>
    ''' XmlDocument erzeugen.
    ''' </summary>
    Public Shared Function ExportSection( _
                s As Section, _
                includeVariables As Boolean, _
                displayInQuestionnaire As Boolean, _
                displayQuestionnaire As Boolean, _
                displaySection As Boolean, _
                displaySectionItems As Boolean, _
                displayCondition As Boolean, _
                includeLinks As Boolean, _
                displayHiddenItems As Boolean) As XmlDocument
        ' Same pattern for a section: its heading is level 4, and its items sit one step deeper
        ' because CreateSectionItemElement adds its own step.
        Dim firstElement As XmlElement = CreateRootElement(s.Name)
        IncludeVariablesOption = includeVariables
        DisplayInQuestionnaireOption = displayInQuestionnaire
        DisplayQuestionnaireOption = displayQuestionnaire
        DisplaySectionOption = displaySection
        DisplaySectionItemsOption = displaySectionItems
        DisplayConditionOption = displayCondition
        IncludeLinksOption = includeLinks
        DisplayHiddenItemsOption = displayHiddenItems
        firstElement.AppendChild(CreateSection(s))
        firstElement.AppendChild(CreateLegalValueTablesElement())

        'Document erzeugen
        Return XmlOutput
    End Function
    ''' <summary>
    ''' XmlDocument erzeugen.
    ''' </summary>
    Public Shared Function ExportSectionItem( _
                si As SectionItem, _
                includeVariables As Boolean, _
                displayInQuestionnaire As Boolean, _
                displayQuestionnaire As Boolean, _
                displaySection As Boolean, _
                displaySectionItems As Boolean, _
                displayCondition As Boolean, _
                includeLinks As Boolean, _
                displayHiddenItems As Boolean) As XmlDocument

        Dim firstElement As XmlElement

        IncludeVariablesOption = includeVariables
        DisplayInQuestionnaireOption = displayInQuestionnaire
        DisplayQuestionnaireOption = displayQuestionnaire
        DisplaySectionOption = displaySection
        DisplaySectionItemsOption = displaySectionItems
        DisplayConditionOption = displayCondition
        IncludeLinksOption = includeLinks
        DisplayHiddenItemsOption = displayHiddenItems
        XmlOutput = New XmlDocument()
        firstElement = CreateRootElement(si.Name)

        ' Dispatch is by exact runtime type. A subclass of Question, Information or CheckPoint
        ' matches none of the three tests, and then only the root skeleton and the appendix are
        ' produced.
        If si.GetType().Equals(GetType(Question)) Then
            firstElement.AppendChild(CreateQuestion(DirectCast(si, Question)))
        End If
        If si.GetType().Equals(GetType(Information)) Then
            firstElement.AppendChild(CreateInformation(DirectCast(si, Information)))
        End If
        If si.GetType().Equals(GetType(CheckPoint)) Then
            firstElement.AppendChild(CreateCheckPoint(DirectCast(si, CheckPoint)))
        End If
        ' The appendix is still added; for a single checkpoint it lists the tables of every select
        ' question nested inside it.
        firstElement.AppendChild(CreateLegalValueTablesElement())

        'Document erzeugen
        Return XmlOutput
    End Function
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateRootElement(
                name As String) As XmlElement
        ' Builds the fixed skeleton and resets the per-export state: document, legal-table list
        ' and indent buffer. Every Export method must call it before any other builder, since
        ' those all create nodes through XmlOutput.
        Dim rootNode As XmlElement
        Dim nameElement As XmlElement
        Dim styleElement As XmlElement
        Dim bodyElement As XmlElement
        Dim headElement As XmlElement
        Dim metaElement As XmlElement
        Dim contentElement As XmlElement
        Dim scriptElement As XmlElement
        Dim attr As XmlAttribute

        'Document erzeugen
        XmlOutput = New XmlDocument()
        GeneratedLegalTables = New List(Of LegalValuesTable)

        ' The root gets a head and a body. The name element goes into the head before the style,
        ' meta and script elements, so it is the head's first child.
        rootNode = XmlOutput.CreateElement(StringTable.TtA(10800))
        nameElement = XmlOutput.CreateElement(StringTable.TtA(10812))
        styleElement = XmlOutput.CreateElement(StringTable.TtA(9880))
        bodyElement = XmlOutput.CreateElement(StringTable.TtA(10826))
        headElement = XmlOutput.CreateElement(StringTable.TtA(10838))
        metaElement = XmlOutput.CreateElement(StringTable.TtA(10850))
        contentElement = XmlOutput.CreateElement(StringTable.TtA(10862))
        scriptElement = XmlOutput.CreateElement(StringTable.TtA(10872))

        XmlOutput.AppendChild(rootNode)
        rootNode.AppendChild(headElement)
        rootNode.AppendChild(bodyElement)
        ' The exported object's Name is set as InnerText, so the XmlDocument escapes any markup
        ' characters in it.
        nameElement.InnerText = name
        headElement.AppendChild(nameElement)

        ' TtA(10888) is the attribute name used here for the style element, again for the script
        ' element, and later for the type attribute of input elements.
        attr = XmlOutput.CreateAttribute(StringTable.TtA(10888))
        attr.Value = StringTable.TtA(10900)
        styleElement.Attributes.Append(attr)
        styleElement.InnerText = StringTable.TtA(10920)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11130))
        attr.Value = StringTable.TtA(11154)
        metaElement.Attributes.Append(attr)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11182))
        attr.Value = StringTable.TtA(11200)
        metaElement.Attributes.Append(attr)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(10888))
        attr.Value = StringTable.TtA(11252)
        scriptElement.Attributes.Append(attr)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11286))
        attr.Value = StringTable.TtA(11306)
        scriptElement.Attributes.Append(attr)
        ' The script text is four string-table lines joined with Environment.NewLine, and a
        ' newline also follows the last one.
        scriptElement.InnerText = StringTable.TtA(11330) & Environment.NewLine & StringTable.TtA(11386) & Environment.NewLine & StringTable.TtA(11392) & Environment.NewLine & StringTable.TtA(11446) & Environment.NewLine
        headElement.AppendChild(styleElement)
        headElement.AppendChild(metaElement)
        headElement.AppendChild(scriptElement)

        ' Three attributes go on the root; the second and third share the value TtA(11538).
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11452))
        attr.Value = StringTable.TtA(11466)
        rootNode.Attributes.Append(attr)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11526))
        attr.Value = StringTable.TtA(11538)
        rootNode.Attributes.Append(attr)
        attr = XmlOutput.CreateAttribute(StringTable.TtA(11546))
        attr.Value = StringTable.TtA(11538)
        rootNode.Attributes.Append(attr)

        ' The content element is the body's only child and is what the caller receives. Both the
        ' exported tree and the legal-value appendix are appended to it.
        attr = XmlOutput.CreateAttribute(StringTable.TtA(9880))
        attr.Value = StringTable.TtA(11566)
        contentElement.Attributes.Append(attr)
        bodyElement.AppendChild(contentElement)
        ' Resetting the indent buffer here makes each export start at depth zero, even if an
        ' earlier export ended with unbalanced steps.
        DebugWriter = New System.Text.StringBuilder("")

        Return contentElement
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateLegalValueTablesElement() As XmlElement
        ' Builds the appendix: a break, a separator, a level-3 heading and a four-row table. The
        ' rows are application version, context study version, its last modification and the
        ' current time, with both dates formatted with TtA(11898). If any tables were collected,
        ' one heading and one table per collected legal-value table follow.
        Dim legalValueTables As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim row As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11668))
        Dim label As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11676))
        Dim value As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11684))
        Dim table As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11692))
        Dim separator As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11706))
        Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))

        legalValueTables.AppendChild(lineBreak)
        legalValueTables.AppendChild(separator)
        legalValueTables.AppendChild(CreateHeadingElement(3, StringTable.TtA(11722)))

        label.InnerText = StringTable.TtA(11768)
        ' My.Application.Info.Version is the running assembly's version, not the study's.
        value.InnerText = My.Application.Info.Version.ToString()
        row.AppendChild(label)
        row.AppendChild(value)
        table.AppendChild(row)

        ' Fresh label, value and row elements are needed for each row, because appending the
        ' earlier nodes again would move them out of the previous row instead of copying them.
        label = XmlOutput.CreateElement(StringTable.TtA(11676))
        value = XmlOutput.CreateElement(StringTable.TtA(11684))
        row = XmlOutput.CreateElement(StringTable.TtA(11668))
        label.InnerText = StringTable.TtA(11808)
        ' Reads ContextClass.Study and not the object passed to the Export method, so for a set,
        ' questionnaire or section export these rows still describe the context study.
        value.InnerText = ContextClass.Study.Version
        row.AppendChild(label)
        row.AppendChild(value)
        table.AppendChild(row)

        label = XmlOutput.CreateElement(StringTable.TtA(11676))
        value = XmlOutput.CreateElement(StringTable.TtA(11684))
        row = XmlOutput.CreateElement(StringTable.TtA(11668))
        label.InnerText = StringTable.TtA(11842)
        value.InnerText = ContextClass.Study.lastModification.ToString(StringTable.TtA(11898))
        row.AppendChild(label)
        row.AppendChild(value)
        table.AppendChild(row)

        label = XmlOutput.CreateElement(StringTable.TtA(11676))
        value = XmlOutput.CreateElement(StringTable.TtA(11684))
        row = XmlOutput.CreateElement(StringTable.TtA(11668))
        label.InnerText = StringTable.TtA(11936)
        ' Uses the local clock at export time, with the same format as the modification date.
        value.InnerText = DateTime.Now.ToString(StringTable.TtA(11898))
        row.AppendChild(label)
        row.AppendChild(value)
        table.AppendChild(row)
        legalValueTables.AppendChild(table)

        ' Tables are collected only by the select branch of CreateOptionItemElement, so exports
        ' without such questions stop after the version table.
        If GeneratedLegalTables.Count > 0 Then
            separator = XmlOutput.CreateElement(StringTable.TtA(11706))
            lineBreak = XmlOutput.CreateElement(StringTable.TtA(11714))
            legalValueTables.AppendChild(lineBreak)
            legalValueTables.AppendChild(separator)
            ' CloneNode(False) creates two further break elements. Appending lineBreak itself
            ' again would only move the one node, which would leave a single break.
            legalValueTables.AppendChild(lineBreak.CloneNode(False))
            legalValueTables.AppendChild(lineBreak.CloneNode(False))
            legalValueTables.AppendChild(CreateHeadingElement(1, StringTable.TtA(11974)))
            ' Sorts the shared list in place by CompareLegalValuesTables, that is by each table's
            ' ToString text; the list is rebuilt on the next export anyway.
            GeneratedLegalTables.Sort(New Comparison(Of LegalValuesTable)(AddressOf CompareLegalValuesTables))
            For Each legalTable As LegalValuesTable In GeneratedLegalTables
                Dim tableElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11692))
                Dim tableAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12014))
                Dim tableRow As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11668))
                Dim headerCell As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11676))
                ' A sorted copy by item text; the table's own LegalValues order is left unchanged,
                ' and that order is what the select options use.
                Dim sortedValues As List(Of LegalValueItem) = GetSortedLegalValues(legalTable, New Comparison(Of LegalValueItem)(AddressOf CompareLegalValueItemsByText))
                ' Every appendix table gets attribute TtA(12014) with value TtA(12030). The header
                ' row uses TtA(11676) cells, like the version table's labels, while data rows use
                ' TtA(11684) cells.
                tableAttribute.Value = StringTable.TtA(12030)
                tableElement.Attributes.Append(tableAttribute)
                legalValueTables.AppendChild(CreateHeadingElement(3, legalTable.Name))
                headerCell.InnerText = StringTable.TtA(12036)
                tableRow.AppendChild(headerCell)
                headerCell = XmlOutput.CreateElement(StringTable.TtA(11676))
                headerCell.InnerText = StringTable.TtA(12048)
                tableRow.AppendChild(headerCell)
                tableElement.AppendChild(tableRow)
                For Each item As LegalValueItem In sortedValues
                    ' Hidden items are skipped unless DisplayHiddenItemsOption is set, the same
                    ' filter the question builders apply, so the appendix matches what the
                    ' questions show. Each row holds text then value, and Value is written through
                    ' ToString.
                    If DisplayHiddenItemsOption OrElse Not item.Hidden Then
                        tableRow = XmlOutput.CreateElement(StringTable.TtA(11668))
                        Dim textCell As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11684))
                        Dim valueCell As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11684))
                        textCell.InnerText = item.Text
                        valueCell.InnerText = item.Value.ToString()
                        tableRow.AppendChild(textCell)
                        tableRow.AppendChild(valueCell)
                        tableElement.AppendChild(tableRow)
                    End If
                Next
                legalValueTables.AppendChild(tableElement)
            Next
        End If
        Return legalValueTables
    End Function
    ''' <summary>
    ''' Liste von LegalValueItem Objekten sortieren
    ''' </summary>
    Private Shared Function GetSortedLegalValues(tbl As LegalValuesTable, comparison As Comparison(Of LegalValueItem)) As List(Of LegalValueItem)
        ' Copies the items into a new list before sorting, so the comparison never reorders
        ' tbl.LegalValues. List.Sort is not stable, so items that compare equal may come out in
        ' any order.
        Dim result As New List(Of LegalValueItem)
        For Each item As LegalValueItem In tbl.LegalValues
            result.Add(item)
        Next
        result.Sort(comparison)
        Return result
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateVariables(_vars As List(Of Variable)) As XmlElement
        ' Works one step deeper than the caller. Each variable gets an indent element at that
        ' depth, its name formatted through TtA(12062), and a TtA(11714) element, the same element
        ' name used for breaks elsewhere. An empty list yields an empty container.
        Dim variableElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        CreateDebugOutputStep()

        For Each variable As Variable In _vars
            Dim dataElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
            Dim variableNameElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
            variableNameElement.InnerText = String.Format(StringTable.TtA(12062), variable.VariableName)
            variableElement.AppendChild(CreateIndentElement())
            variableElement.AppendChild(variableNameElement)
            variableElement.AppendChild(dataElement)
        Next
        CleanDebugOutputStep()
        Return variableElement
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateVariables(_vars As List(Of String)) As XmlElement
        ' Same layout as the Variable overload, used for the label lists. A list that is still
        ' Nothing because InitializeLabelLists was not called makes the For Each throw.
        Dim variableElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        CreateDebugOutputStep()

        For Each variableName As String In _vars
            Dim dataElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
            Dim variableNameElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
            variableNameElement.InnerText = String.Format(StringTable.TtA(12062), variableName)
            variableElement.AppendChild(CreateIndentElement())
            variableElement.AppendChild(variableNameElement)
            variableElement.AppendChild(dataElement)
        Next
        CleanDebugOutputStep()
        Return variableElement
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateStudyElement(e As Study) As XmlElement
        ' Top of the tree: the study heading is level 1, and each questionnaire set is rendered
        ' one indent step deeper, followed by a break element.
        Dim studyData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        ' The OID value is the GUID text with every TtA(12104) occurrence removed, formatted
        ' through TtA(12084). Every builder that writes an OID uses the same two lookups.
        attrOID.Value = String.Format(StringTable.TtA(12084), e.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        studyData.Attributes.Append(attrOID)
        studyData.AppendChild(CreateIndentElement())
        studyData.AppendChild(CreateHeadingElement(1, e.Name))
        ' Worked depth for a study export: the study indent is empty and sets get 1 step.
        ' Questionnaires get 2, because the set steps before its loop. Sections get 3, items 4 and
        ' question answers 5.
        CreateDebugOutputStep()
        For Each item As QuestionnaireSet In e.QuestionnarieSets
            Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
            studyData.AppendChild(CreateQuestionnaireSet(item))
            studyData.AppendChild(lineBreak)
        Next
        CleanDebugOutputStep()
        Return studyData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateQuestionnaireSet(e As QuestionnaireSet) As XmlElement
        ' The set heading is level 2 and its sub-headings level 3. Each optional block is wrapped
        ' in its own step, so its heading sits one step deeper than the set.
        Dim questionnaireSetData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attrOID.Value = String.Format(StringTable.TtA(12084), e.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        questionnaireSetData.Attributes.Append(attrOID)
        questionnaireSetData.AppendChild(CreateIndentElement())
        questionnaireSetData.AppendChild(CreateHeadingElement(2, e.Name))
        ' And does not short-circuit, so e.Variables.Count is evaluated even when HasVariables or
        ' the option is False, and Variables must therefore not be Nothing. With the set at depth
        ' d, this heading sits at d+1 and the variable lines at d+2, because CreateVariables adds
        ' a step of its own.
        If e.HasVariables And IncludeVariablesOption And e.Variables.Count > 0 Then
            CreateDebugOutputStep()
            questionnaireSetData.AppendChild(CreateIndentElement())
            questionnaireSetData.AppendChild(CreateHeadingElement(3, StringTable.TtA(12110)))
            questionnaireSetData.AppendChild(CreateVariables(e.Variables))
            CleanDebugOutputStep()
        End If
        ' Shows the 22-entry set label list, whether or not the set has variables.
        If DisplaySectionItemsOption Then
            CreateDebugOutputStep()
            questionnaireSetData.AppendChild(CreateIndentElement())
            questionnaireSetData.AppendChild(CreateHeadingElement(3, StringTable.TtA(12150)))
            questionnaireSetData.AppendChild(CreateVariables(SetInformationLabels))
            CleanDebugOutputStep()
        End If
        ' Each questionnaire is preceded by a TtA(11706) element, the same element the appendix
        ' uses as its separator.
        CreateDebugOutputStep()
        For Each item As Questionnaire In e.Questionnaires
            Dim questionnaireInSet As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11706))
            questionnaireSetData.AppendChild(questionnaireInSet)
            questionnaireSetData.AppendChild(CreateQuestionnaire(item))
        Next
        CleanDebugOutputStep()
        Return questionnaireSetData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateQuestionnaire(q As Questionnaire) As XmlElement
        ' Same shape as the set builder one heading level lower (3, with sub-headings at 4), using
        ' the 19-entry questionnaire labels. Sections are rendered one step deeper, with no
        ' separator between them.
        Dim questionnaireData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attrOID.Value = String.Format(StringTable.TtA(12084), q.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        questionnaireData.Attributes.Append(attrOID)
        questionnaireData.AppendChild(CreateIndentElement())
        questionnaireData.AppendChild(CreateHeadingElement(3, q.Name))
        If q.HasVariables And IncludeVariablesOption And q.Variables.Count > 0 Then
            CreateDebugOutputStep()
            questionnaireData.AppendChild(CreateIndentElement())
            questionnaireData.AppendChild(CreateHeadingElement(4, StringTable.TtA(12110)))
            questionnaireData.AppendChild(CreateVariables(q.Variables))
            CleanDebugOutputStep()
        End If
        If DisplaySectionItemsOption Then
            CreateDebugOutputStep()
            questionnaireData.AppendChild(CreateIndentElement())
            questionnaireData.AppendChild(CreateHeadingElement(4, StringTable.TtA(12150)))
            questionnaireData.AppendChild(CreateVariables(QuestionnaireInformationLabels))
            CleanDebugOutputStep()
        End If
        CreateDebugOutputStep()
        For Each item As Section In q.Sections
            questionnaireData.AppendChild(CreateSection(item))
        Next
        CleanDebugOutputStep()
        Return questionnaireData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateSection(s As Section) As XmlElement
        ' The link element and its attribute are created up front, but they are attached only when
        ' IncludeLinksOption is set; otherwise they stay unparented nodes of the document.
        Dim sectionData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim linkElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12170))
        Dim linkAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(9880))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attrOID.Value = String.Format(StringTable.TtA(12084), s.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        sectionData.Attributes.Append(attrOID)
        sectionData.AppendChild(CreateIndentElement())
        sectionData.AppendChild(CreateHeadingElement(4, s.Name))

        ' Same gate as for sets and questionnaires, with level-5 sub-headings.
        If s.HasVariables And IncludeVariablesOption And s.Variables.Count > 0 Then
            CreateDebugOutputStep()
            sectionData.AppendChild(CreateIndentElement())
            sectionData.AppendChild(CreateHeadingElement(5, StringTable.TtA(12110)))
            sectionData.AppendChild(CreateVariables(s.Variables))
            CleanDebugOutputStep()
        End If

        If DisplaySectionItemsOption Then
            CreateDebugOutputStep()
            sectionData.AppendChild(CreateIndentElement())
            sectionData.AppendChild(CreateHeadingElement(5, StringTable.TtA(12150)))
            sectionData.AppendChild(CreateVariables(SectionInformationLabels))
            CleanDebugOutputStep()
        End If
        ' No extra step is added here because CreateSectionItemElement adds its own.
        sectionData.AppendChild(CreateSectionItemElement(s.SectionItems))
        If IncludeLinksOption Then
            ' The link follows the items, so when present it is the section's last child.
            linkAttribute.Value = StringTable.TtA(12176)
            linkElement.Attributes.Append(linkAttribute)
            sectionData.AppendChild(linkElement)
        End If
        Return sectionData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateSectionItemElement(s As List(Of SectionItem)) As XmlElement
        ' Walks the items in list order and dispatches on exact runtime type, so an item of any
        ' other type, including a subclass, adds nothing. Checkpoints call back into this method
        ' for their own items, so each nesting level adds one indent step.
        Dim sectionData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        CreateDebugOutputStep()
        For Each itemItem As SectionItem In s
            If itemItem.GetType().Equals(GetType(Information)) Then
                sectionData.AppendChild(CreateInformation(DirectCast(itemItem, Information)))
            End If
            If itemItem.GetType().Equals(GetType(Question)) Then
                sectionData.AppendChild(CreateQuestion(DirectCast(itemItem, Question)))
            End If
            If itemItem.GetType().Equals(GetType(CheckPoint)) Then
                sectionData.AppendChild(CreateCheckPoint(DirectCast(itemItem, CheckPoint)))
            End If
        Next
        CleanDebugOutputStep()
        Return sectionData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateInformation(s As Information) As XmlElement
        ' Children in order: indent, optional path block, the number-and-text element, then a
        ' break.
        Dim sectionData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim pathElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim mainText As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12230))
        Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attrOID.Value = String.Format(StringTable.TtA(12084), s.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        sectionData.Attributes.Append(attrOID)
        sectionData.AppendChild(CreateIndentElement())
        ' The path is shown only with DisplayConditionOption, and GetItemPath needs the item to
        ' have a Study among its ancestors.
        If DisplayConditionOption Then
            pathElement.AppendChild(CreateTextElement(GetItemPath(s)))
            sectionData.AppendChild(pathElement)
        End If

        ' The number and main text are combined through the format string TtA(12236).
        ' CreateCheckPoint uses the same format.
        mainText.InnerText = String.Format(StringTable.TtA(12236), s.Number, s.MainText)

        sectionData.AppendChild(mainText)
        sectionData.AppendChild(lineBreak)
        Return sectionData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateQuestion(s As Question) As XmlElement
        ' Builds the indent, an optional path, the number, group and main text via TtA(12256),
        ' optional variable-name text and a break. For visible questions it adds the answer block
        ' and a second break.
        Dim sectionData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim pathElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim questionText As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12230))
        Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
        Dim variableElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim answerElement As XmlElement

        Dim attr As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attr.Value = String.Format(StringTable.TtA(12084), s.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        sectionData.Attributes.Append(attr)
        sectionData.AppendChild(CreateIndentElement())
        If DisplayConditionOption Then
            pathElement.AppendChild(CreateTextElement(GetItemPath(s)))
            sectionData.AppendChild(pathElement)
        End If
        questionText.InnerText = String.Format(StringTable.TtA(12256), s.Number, s.GroupText, s.MainText)
        sectionData.AppendChild(questionText)

        ' The And terms all run left to right, including ScreenTemplate.ToLower(), so
        ' ScreenTemplate must not be Nothing. The Trim test after AndAlso runs only when the
        ' earlier terms are True, which includes VariableName being non-empty. The lowered
        ' template is compared with TtA(5384), the lookup used as input type in the TtA(3398)
        ' branch.
        If DisplayInQuestionnaireOption And Not String.IsNullOrEmpty(s.VariableName) And s.ScreenTemplate.ToLower() <> StringTable.TtA(5384) AndAlso Not String.IsNullOrEmpty(s.VariableName.Trim()) Then
            variableElement.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12286), s.VariableName)))
            sectionData.AppendChild(variableElement)
        End If
        sectionData.AppendChild(lineBreak)
        ' Invisible questions keep their text but get no answer block. CreateOptionItemElement
        ' always returns a new element, possibly empty, so for visible questions the Nothing check
        ' passes and the second break is always added.
        If s.Visible Then
            answerElement = CreateOptionItemElement(s)
            If answerElement IsNot Nothing Then
                sectionData.AppendChild(answerElement)
                lineBreak = XmlOutput.CreateElement(StringTable.TtA(11714))
                sectionData.AppendChild(lineBreak)
            End If
        End If
        Return sectionData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateCheckPoint(s As CheckPoint) As XmlElement
        ' Same header as CreateInformation, then an optional condition line, a break, and a
        ' container with the checkpoint's own items rendered through CreateSectionItemElement.
        Dim sectionData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim pathElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim mainText As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12230))
        Dim itemsElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim conditionElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
        Dim attrOID As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        attrOID.Value = String.Format(StringTable.TtA(12084), s.Guid.ToString().Replace(StringTable.TtA(12104), ""))
        sectionData.Attributes.Append(attrOID)
        sectionData.AppendChild(CreateIndentElement())
        If DisplayConditionOption Then
            pathElement.AppendChild(CreateTextElement(GetItemPath(s)))
            sectionData.AppendChild(pathElement)
        End If
        mainText.InnerText = String.Format(StringTable.TtA(12236), s.Number, s.MainText)
        sectionData.AppendChild(mainText)
        ' The condition is shown only with DisplaySectionOption, and only if something remains
        ' after removing every TtA(12300) occurrence and trimming, so a condition made only of
        ' that text and spaces is suppressed. The left side before AndAlso keeps Replace from
        ' being called on Nothing.
        If DisplaySectionOption And Not String.IsNullOrEmpty(s.Condition) AndAlso Not String.IsNullOrEmpty(s.Condition.Replace(StringTable.TtA(12300), "").Trim()) Then
            Dim cleanCond As String = String.Format(StringTable.TtA(12306), s.Condition.Replace(StringTable.TtA(12300), "").Trim())
            ' When BranchIf is False, the TtA(12322) text is appended to the formatted condition.
            If Not s.BranchIf Then cleanCond &= StringTable.TtA(12322)
            conditionElement.AppendChild(CreateTextElement(cleanCond))
            sectionData.AppendChild(conditionElement)
        End If
        sectionData.AppendChild(lineBreak)
        ' Recursion worked through: a checkpoint whose items render at depth 4 has its own items
        ' rendered at depth 5, and an inner checkpoint's items at 6.
        itemsElement.AppendChild(CreateSectionItemElement(s.SectionItems))
        sectionData.AppendChild(itemsElement)
        Return sectionData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateOptionItemElement(s As Question) As XmlElement
        ' Chooses the answer layout by exact, case-sensitive match of ScreenTemplate against
        ' string-table values. A template matching no Case leaves the container empty. One indent
        ' step is added for the whole block and removed before returning.
        Dim answerData As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        Dim legalValueTable As LegalValuesTable
        CreateDebugOutputStep()
        Select Case s.ScreenTemplate
            ' Seven text lines, each a TtA format applied to VariableName, shown only with
            ' DisplayInQuestionnaireOption; without it this template adds nothing.
            Case StringTable.TtA(3498)
                If DisplayInQuestionnaireOption Then
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12554), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12580), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12606), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12626), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12646), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12668), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                    answerData.AppendChild(CreateIndentElement())
                    answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12690), s.VariableName)))
                    answerData.AppendChild(XmlOutput.CreateElement(StringTable.TtA(11714)))
                End If
            Case StringTable.TtA(12344)
                answerData.AppendChild(CreateIndentElement())
                ' Input of type TtA(9868) with size 10, half the size CreateTextInputElement uses.
                answerData.AppendChild(CreateInputElement(StringTable.TtA(9868), "", "", "", (10).ToString()))
            Case StringTable.TtA(12394)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(12036)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(12412)
                answerData.AppendChild(CreateIndentElement())
                ' GetLegalValuesByName is called on the Study type, not on the exported study. If
                ' no table is found, only the indent is added and nothing is recorded for the
                ' appendix.
                legalValueTable = Study.GetLegalValuesByName(s.LegalValueTable)
                Dim selectElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12754))
                Dim emptyElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
                If legalValueTable IsNot Nothing Then
                    ' Recording the table here is what makes it appear in the appendix, and the
                    ' Contains check keeps a table shared by several questions from being listed
                    ' twice.
                    If Not GeneratedLegalTables.Contains(legalValueTable) Then GeneratedLegalTables.Add(legalValueTable)
                    Dim optionElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12770))
                    Dim valueAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12786))
                    ' The first option carries the fixed value TtA(12800) and shows the table
                    ' name. The item options follow in LegalValues order, unsorted, unlike the
                    ' appendix rows.
                    valueAttribute.Value = StringTable.TtA(12800)
                    optionElement.InnerText = legalValueTable.Name
                    optionElement.Attributes.Append(valueAttribute)
                    selectElement.AppendChild(optionElement)
                    For Each item As LegalValueItem In legalValueTable.LegalValues
                        If DisplayHiddenItemsOption OrElse Not item.Hidden Then
                            optionElement = XmlOutput.CreateElement(StringTable.TtA(12770))
                            valueAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12786))
                            valueAttribute.Value = item.Value.ToString()
                            If DisplayQuestionnaireOption Then
                                ' With DisplayQuestionnaireOption the text combines Text and Value
                                ' via TtA(12808); the value attribute holds Value either way.
                                optionElement.InnerText = String.Format(StringTable.TtA(12808), item.Text, item.Value.ToString())
                            Else
                                optionElement.InnerText = item.Text
                            End If
                            optionElement.Attributes.Append(valueAttribute)
                            selectElement.AppendChild(optionElement)
                        End If
                    Next
                    answerData.AppendChild(selectElement)
                    ' An empty TtA(11656) element follows the select.
                    answerData.AppendChild(emptyElement)
                End If
            Case StringTable.TtA(12460)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(12516)
            ' These two templates match and add no answer layout at all.
            Case StringTable.TtA(12504)
            Case StringTable.TtA(12472)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(3398)
                ' Unlike the select branch, the two choice-list templates do not record the table,
                ' so it reaches the appendix only if some select question also uses it.
                legalValueTable = Study.GetLegalValuesByName(s.LegalValueTable)
                If legalValueTable IsNot Nothing Then
                    For Each item As LegalValueItem In legalValueTable.LegalValues
                        If DisplayHiddenItemsOption OrElse Not item.Hidden Then
                            Dim textElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
                            Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
                            textElement.InnerText = item.Text
                            answerData.AppendChild(CreateIndentElement())
                            ' Input of type TtA(5384) whose value is the item's ShortName, with
                            ' empty name and no size attribute; the item text follows as a
                            ' separate element.
                            answerData.AppendChild(CreateInputElement(StringTable.TtA(5384), "", "", item.ShortName.ToString(), ""))
                            answerData.AppendChild(textElement)
                            If DisplayInQuestionnaireOption Then
                                ' Optional text that combines VariableName and ShortName via
                                ' TtA(12854).
                                answerData.AppendChild(CreateTextElement(String.Format(StringTable.TtA(12854), s.VariableName, item.ShortName.ToString())))
                            End If
                            answerData.AppendChild(lineBreak)
                        End If
                    Next
                End If
            Case StringTable.TtA(3538)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(12492)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
            Case StringTable.TtA(12374)
                answerData.AppendChild(CreateIndentElement())
                ' Text area of 5 rows by 50 columns whose content is TtA(3392).
                Dim textArea As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12710))
                Dim rowsAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12730))
                Dim colsAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12742))
                rowsAttribute.Value = (5).ToString()
                colsAttribute.Value = (50).ToString()
                textArea.Attributes.Append(rowsAttribute)
                textArea.Attributes.Append(colsAttribute)
                textArea.InnerText = StringTable.TtA(3392)
                answerData.AppendChild(textArea)
            Case StringTable.TtA(12432)
                legalValueTable = Study.GetLegalValuesByName(s.LegalValueTable)
                If legalValueTable IsNot Nothing Then
                    For Each item As LegalValueItem In legalValueTable.LegalValues
                        If DisplayHiddenItemsOption OrElse Not item.Hidden Then
                            Dim textElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
                            Dim lineBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
                            textElement.InnerText = item.Text
                            answerData.AppendChild(CreateIndentElement())
                            ' In this template the input value is the item's Value, and the
                            ' table name is the group name.
                            answerData.AppendChild(CreateInputElement(StringTable.TtA(12830), "", legalValueTable.Name, item.Value.ToString(), ""))
                            answerData.AppendChild(textElement)
                            If DisplayQuestionnaireOption Then
                                ' The value text is joined by concatenation with TtA(12844), not
                                ' through a format string.
                                answerData.AppendChild(CreateTextElement(StringTable.TtA(12844) & item.Value.ToString()))
                            End If
                            answerData.AppendChild(lineBreak)
                        End If
                    Next
                End If
            Case StringTable.TtA(3750)
                answerData.AppendChild(CreateIndentElement())
                answerData.AppendChild(CreateTextInputElement())
        End Select
        CleanDebugOutputStep()
        Return answerData
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateTextInputElement() As XmlElement
        ' Used by most free-text templates: an input of type TtA(9868) with empty oid, name and
        ' value, and size 20.
        Return CreateInputElement(StringTable.TtA(9868), "", "", "", (20).ToString())
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateInputElement(inputType As String, oid As String, name As String, value As String, Optional size As String = "") As XmlElement
        ' Attributes are added in the order type, value, name, oid. Those passed as empty strings
        ' still appear with empty values, while size is left off entirely when empty. Every shown
        ' caller passes an empty oid.
        Dim result As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12876))
        Dim typeAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(10888))
        Dim sizeAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12890))
        Dim nameAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12902))
        Dim valueAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12786))
        Dim oidAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12076))
        typeAttribute.Value = inputType
        sizeAttribute.Value = size
        nameAttribute.Value = name
        valueAttribute.Value = value
        oidAttribute.Value = oid
        result.Attributes.Append(typeAttribute)
        result.Attributes.Append(valueAttribute)
        result.Attributes.Append(nameAttribute)
        result.Attributes.Append(oidAttribute)
        If size <> "" Then result.Attributes.Append(sizeAttribute)
        Return result
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateHeadingElement(level As Integer, text As String) As XmlElement
        ' A wrapper holding a TtA(12966) element with a size attribute around a TtA(12230) text
        ' element, followed by two TtA(11714) elements.
        Dim textElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12230))
        Dim headingElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12966))
        Dim sizeAttribute As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12890))
        Dim firstBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
        Dim secondBreak As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11714))
        Dim result As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        ' Size is 7 minus level, so level 1 (study) gives 6, level 3 gives 4 and level 5 (section
        ' sub-headings) gives 2; deeper levels get smaller sizes.
        Dim size As Integer = 7 - level
        sizeAttribute.Value = size.ToString()
        headingElement.Attributes.Append(sizeAttribute)
        textElement.InnerText = text
        headingElement.AppendChild(textElement)
        result.AppendChild(headingElement)
        result.AppendChild(firstBreak)
        result.AppendChild(secondBreak)
        Return result
    End Function
    ''' <summary>
    ''' Element aufbauen.
    ''' </summary>
    Private Shared Function CreateTextElement(text As String) As XmlElement
        ' Uses the same outer element name as headings, but with attribute TtA(12992) set to
        ' TtA(13006) instead of a size; the text sits in a TtA(12978) child.
        Dim result As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12966))
        Dim textElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(12978))
        Dim attr As XmlAttribute = XmlOutput.CreateAttribute(StringTable.TtA(12992))
        attr.Value = StringTable.TtA(13006)
        result.Attributes.Append(attr)
        ' InnerText escapes the text, so callers pass raw text.
        textElement.InnerText = text
        result.AppendChild(textElement)
        Return result
    End Function
    ''' <summary>
    ''' Builds the item's location from its Section, Questionnaire and QuestionnaireSet ancestors,
    ''' prepending TtA(12104) plus the name at each match so the outermost name ends up first.
    ''' Writing the separator as S and the tail as T, ancestors Set A, Questionnaire B and Section C
    ''' give SCT, then SBSCT, then SASBSCT. The walk stops only at a Study ancestor, so the item
    ''' must sit under one.
    ''' </summary>
    Private Shared Function GetItemPath(item As SectionItem) As String
        Dim parentObject As GenericObject = item.Parent
        Dim path As String = StringTable.TtA(3392)
        While Not TypeOf parentObject Is Study
            If TypeOf parentObject Is Section Or TypeOf parentObject Is Questionnaire Or TypeOf parentObject Is QuestionnaireSet Then
                path = StringTable.TtA(12104) & parentObject.Name & path
            End If
            parentObject = parentObject.Parent
        End While
        ' Substring(1) drops the first character of the built string, which is the start of the
        ' leading separator when at least one ancestor matched.
        Return path.Substring(1)
    End Function
    ''' <summary>
    ''' Delegates to System.Web.HttpUtility.HtmlEncode, which replaces markup characters such as
    ''' &lt; and &amp; with entity references.
    ''' </summary>
    Private Shared Function EncodeHtml(s As String) As String
        Return System.Web.HttpUtility.HtmlEncode(s)
    End Function
#End Region
#Region "Debugging"
    ''' <summary>
    ''' Each call must be paired with a later CleanDebugOutputStep in the same builder; an unpaired
    ''' call leaves later siblings indented one step too deep.
    ''' </summary>
    Private Shared Sub CreateDebugOutputStep()
        DebugWriter.Append(StringTable.TtA(12914))
    End Sub
    Private Shared Sub CleanDebugOutputStep()
        ' Removes exactly one step's length from the end of the buffer.
        RemoveFromEnd(DebugWriter, StringTable.TtA(12914).Length)
    End Sub
    Private Shared Function CreateIndentElement() As XmlElement
        Dim indentElement As XmlElement = XmlOutput.CreateElement(StringTable.TtA(11656))
        ' The element keeps the text current at creation, so later steps don't change indents
        ' already emitted.
        indentElement.InnerText = DebugWriter.ToString()
        Return indentElement
    End Function
    Private Shared Sub RemoveFromEnd(ByRef builder As System.Text.StringBuilder, length As Integer)
        ' Example with a step of length k: a buffer of 3k leaves 2k. A buffer of exactly k goes to
        ' the Else branch and is cleared, the same result. A buffer shorter than k is cleared
        ' instead of making Remove throw.
        If builder.Length > length Then
            builder.Remove(builder.Length - length, length)
        Else
            builder.Remove(0, builder.Length)
        End If
    End Sub
#End Region
#Region "Sortierung"
    ''' <summary>
    ''' Liste von LegalValuesTable Objekten sortieren
    ''' </summary>
    Public Shared Function CompareLegalValuesTables(lv1 As LegalValuesTable, lv2 As LegalValuesTable) As Integer
        ' Orders by whatever LegalValuesTable.ToString returns, using String.CompareTo, which is
        ' culture-sensitive.
        Return lv1.ToString().CompareTo(lv2.ToString())
    End Function
    ''' <summary>
    ''' Liste von LegalValueItem Objekten sortieren
    ''' </summary>
    Public Shared Function CompareLegalValueItemsByText(lv1 As LegalValueItem, lv2 As LegalValueItem) As Integer
        ' Culture-sensitive comparison of Text, used to order the appendix rows.
        Return lv1.Text.CompareTo(lv2.Text)
    End Function
    ''' <summary>
    ''' Liste von LegalValueItem Objekten sortieren
    ''' </summary>
    Public Shared Function CompareLegalValueItemsByValue(lv1 As LegalValueItem, lv2 As LegalValueItem) As Integer
        ' Orders by the Value's own CompareTo instead of by display text.
        Return lv1.Value.CompareTo(lv2.Value)
    End Function
#End Region
End Class
End Namespace
