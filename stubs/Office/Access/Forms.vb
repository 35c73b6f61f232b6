' Stand-in for Access's object model (Microsoft.Office.Interop.Access): Access can't run here.
' Forms and reports: their sections and controls, kept as XML in the database's catalog (MSysObjects);
' a table or query open in datasheet view is a form whose controls are its columns.
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Access.Dao

Namespace Global.Microsoft.Office.Interop.Access

    ''' <summary>Properties set by name, as Access's property sheet holds them.</summary>
    Public MustInherit Class PropertyHolder
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Protected Function GetValue(Of T)(ByVal name As String, Optional ByVal unset As T = Nothing) As T
            Dim value As Object = Nothing
            If Values.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CType(value, T)
            Return unset
        End Function

        Protected Sub SetValue(ByVal name As String, ByVal value As Object)
            Values(name) = value
        End Sub

        Friend Sub Load(ByVal element As XElement)
            For Each a As XAttribute In element.Attributes()
                Values(a.Name.LocalName) = a.Value
            Next
        End Sub

        Friend Sub Store(ByVal element As XElement)
            For Each pair As KeyValuePair(Of String, Object) In Values
                If pair.Value IsNot Nothing Then element.SetAttributeValue(pair.Key, Convert.ToString(pair.Value, Globalization.CultureInfo.InvariantCulture))
            Next
        End Sub
    End Class

    Public Class _Control
        Inherits PropertyHolder

        Friend Owner As _Form3

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public Property ControlType As AcControlType
            Get
                Return CType(GetValue(Of Integer)("ControlType", AcControlType.acTextBox), AcControlType)
            End Get
            Set(value As AcControlType)
                SetValue("ControlType", CInt(value))
            End Set
        End Property

        ''' <summary>The section of the form or report that holds the control.</summary>
        Public Property Section As AcSection
            Get
                Return CType(GetValue(Of Integer)("Section", 0), AcSection)
            End Get
            Set(value As AcSection)
                SetValue("Section", CInt(value))
            End Set
        End Property

        Public Property ControlSource As String
            Get
                Return GetValue(Of String)("ControlSource", "")
            End Get
            Set(value As String)
                SetValue("ControlSource", value)
            End Set
        End Property

        Public Property Caption As String
            Get
                Return GetValue(Of String)("Caption", "")
            End Get
            Set(value As String)
                SetValue("Caption", value)
            End Set
        End Property

        Public Property RowSource As String
            Get
                Return GetValue(Of String)("RowSource", "")
            End Get
            Set(value As String)
                SetValue("RowSource", value)
            End Set
        End Property

        Public Property SourceObject As String
            Get
                Return GetValue(Of String)("SourceObject", "")
            End Get
            Set(value As String)
                SetValue("SourceObject", value)
            End Set
        End Property

        Public Property Format As String
            Get
                Return GetValue(Of String)("Format", "")
            End Get
            Set(value As String)
                SetValue("Format", value)
            End Set
        End Property

        Public Property Left As Integer
            Get
                Return GetValue(Of Integer)("Left")
            End Get
            Set(value As Integer)
                SetValue("Left", value)
            End Set
        End Property

        Public Property Top As Integer
            Get
                Return GetValue(Of Integer)("Top")
            End Get
            Set(value As Integer)
                SetValue("Top", value)
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return GetValue(Of Integer)("Width")
            End Get
            Set(value As Integer)
                SetValue("Width", value)
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return GetValue(Of Integer)("Height")
            End Get
            Set(value As Integer)
                SetValue("Height", value)
            End Set
        End Property

        Public Property ForeColor As Integer
            Get
                Return GetValue(Of Integer)("ForeColor")
            End Get
            Set(value As Integer)
                SetValue("ForeColor", value)
            End Set
        End Property

        Public Property FontName As String
            Get
                Return GetValue(Of String)("FontName", "Calibri")
            End Get
            Set(value As String)
                SetValue("FontName", value)
            End Set
        End Property

        Public Property FontSize As Integer
            Get
                Return GetValue(Of Integer)("FontSize", 11)
            End Get
            Set(value As Integer)
                SetValue("FontSize", value)
            End Set
        End Property

        Public Property FontItalic As Boolean
            Get
                Return GetValue(Of Boolean)("FontItalic")
            End Get
            Set(value As Boolean)
                SetValue("FontItalic", value)
            End Set
        End Property

        Public Property InSelection As Boolean
            Get
                Return GetValue(Of Boolean)("InSelection")
            End Get
            Set(value As Boolean)
                SetValue("InSelection", value)
            End Set
        End Property

        Public ReadOnly Property FormatConditions As New FormatConditions()

        ''' <summary>The option group that holds the control (by name), "" for none.</summary>
        Public Property GroupName As String
            Get
                Return GetValue(Of String)("GroupName", "")
            End Get
            Set(value As String)
                SetValue("GroupName", value)
            End Set
        End Property

        ''' <summary>An option button's value in its group.</summary>
        Public Property OptionValue As Integer
            Get
                Return GetValue(Of Integer)("OptionValue")
            End Get
            Set(value As Integer)
                SetValue("OptionValue", value)
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return GetValue(Of Boolean)("Enabled", True)
            End Get
            Set(value As Boolean)
                SetValue("Enabled", value)
            End Set
        End Property

        Public Property ColumnHidden As Boolean
            Get
                Return GetValue(Of Boolean)("ColumnHidden")
            End Get
            Set(value As Boolean)
                SetValue("ColumnHidden", value)
            End Set
        End Property

        Public Property ColumnOrder As Integer
            Get
                Return GetValue(Of Integer)("ColumnOrder")
            End Get
            Set(value As Integer)
                SetValue("ColumnOrder", value)
            End Set
        End Property

        Public Property Tag As String
            Get
                Return GetValue(Of String)("Tag", "")
            End Get
            Set(value As String)
                SetValue("Tag", value)
            End Set
        End Property

        Public Property TextAlign As Integer
            Get
                Return GetValue(Of Integer)("TextAlign")
            End Get
            Set(value As Integer)
                SetValue("TextAlign", value)
            End Set
        End Property

        Public Property RowSourceType As String
            Get
                Return GetValue(Of String)("RowSourceType", "Table/Query")
            End Get
            Set(value As String)
                SetValue("RowSourceType", value)
            End Set
        End Property

        Public Property DefaultValue As String
            Get
                Return GetValue(Of String)("DefaultValue", "")
            End Get
            Set(value As String)
                SetValue("DefaultValue", value)
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return GetValue(Of Integer)("BorderWidth")
            End Get
            Set(value As Integer)
                SetValue("BorderWidth", value)
            End Set
        End Property

        Public Property BorderColor As Integer
            Get
                Return GetValue(Of Integer)("BorderColor")
            End Get
            Set(value As Integer)
                SetValue("BorderColor", value)
            End Set
        End Property

        Public Property LinkChildFields As String
            Get
                Return GetValue(Of String)("LinkChildFields", "")
            End Get
            Set(value As String)
                SetValue("LinkChildFields", value)
            End Set
        End Property

        Public Property LinkMasterFields As String
            Get
                Return GetValue(Of String)("LinkMasterFields", "")
            End Get
            Set(value As String)
                SetValue("LinkMasterFields", value)
            End Set
        End Property


        ''' <summary>A datasheet's column: the current record's value; else the control's value.</summary>
        Public Property Value As Object
            Get
                If Owner IsNot Nothing AndAlso Owner.IsDatasheet Then Return Owner.CellValue(Name)
                Return GetValue(Of Object)("Value")
            End Get
            Set(value As Object)
                ' In a datasheet this only records the value among the control's properties, and
                ' the getter keeps returning the current row's cell; Access writes the value into
                ' the current record's field.
                SetValue("Value", value)
            End Set
        End Property

        ''' <summary>An option group's controls: those it holds.</summary>
        Public ReadOnly Property Controls As Controls
            Get
                Return New Controls(Owner.AllControls.Where(Function(c) String.Equals(c.GroupName, Name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        ''' <summary>A subform control's form.</summary>
        Public ReadOnly Property Form As Form
            Get
                ' Each read loads a new Form from the saved definition that SourceObject names, so
                ' changes made through one read are not seen through the next unless saved; Access
                ' returns the subform's open form.
                Return Access.Form.LoadForm(Owner.Application, SourceObject)
            End Get
        End Property

        ''' <summary>A control of that type, as the definition names it.</summary>
        Friend Shared Function Create(ByVal type As AcControlType) As Control
            Select Case type
                Case AcControlType.acLabel : Return New Label()
                Case AcControlType.acComboBox : Return New ComboBox()
                Case AcControlType.acSubform : Return New SubForm()
                Case AcControlType.acOptionGroup : Return New OptionGroup()
                Case AcControlType.acOptionButton : Return New OptionButton()
                Case AcControlType.acLine : Return New Line()
                Case Else : Return New TextBox()
            End Select
        End Function
    End Class

    Public Class Control
        Inherits _Control
    End Class

    Public Class _Textbox
        Inherits Control
    End Class

    Public Class TextBox
        Inherits _Textbox
    End Class

    Public Class _Label
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acLabel
        End Sub
    End Class

    Public Class Label
        Inherits _Label
    End Class

    Public Class ComboBox
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acComboBox
        End Sub
    End Class

    Public Class SubForm
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acSubform
        End Sub
    End Class

    Public Class OptionGroup
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acOptionGroup
        End Sub
    End Class

    Public Class OptionButton
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acOptionButton
        End Sub
    End Class

    Public Class Line
        Inherits Control
        Public Sub New()
            ControlType = AcControlType.acLine
        End Sub
    End Class

    Public Class Controls
        Implements IEnumerable
        Private ReadOnly items As List(Of Control)

        Friend Sub New(ByVal items As IEnumerable(Of Control))
            Me.items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Control
            Get
                If TypeOf index Is String Then
                    Dim found As Control = items.FirstOrDefault(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("Access can't find the field '" & CStr(index) & "'.", &H800A0901)
                    Return found
                End If
                ' A number outside the list throws the list's ArgumentOutOfRangeException here,
                ' where Access raises a COM error.
                Return items(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class FormatCondition
        Public Property Type As AcFormatConditionType
        Public Property [Operator] As AcFormatConditionOperator
        Public Property Expression1 As String
        Public Property ForeColor As Integer
    End Class

    Public Class FormatConditions
        Implements IEnumerable
        Private ReadOnly items As New List(Of FormatCondition)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As FormatCondition
            Get
                ' A number outside the list throws ArgumentOutOfRangeException here, where Access
                ' raises a COM error.
                Return items(CInt(index))
            End Get
        End Property

        Public Function Add(ByVal Type As AcFormatConditionType, Optional ByVal [Operator] As AcFormatConditionOperator = AcFormatConditionOperator.acBetween, Optional ByVal Expression1 As Object = Nothing, Optional ByVal Expression2 As Object = Nothing) As FormatCondition
            ' Expression2 is ignored here, so a between condition keeps only its first bound;
            ' Access stores both expressions.
            Dim condition As New FormatCondition With {.Type = Type, .Operator = [Operator], .Expression1 = CStr(Expression1)}
            items.Add(condition)
            Return condition
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A part of a form or report: its controls are those placed in it.</summary>
    Public Class _Section
        Inherits PropertyHolder
        Private ReadOnly owner As _Form3
        Private ReadOnly index As AcSection

        Friend Sub New(ByVal owner As _Form3, ByVal index As AcSection)
            Me.owner = owner
            Me.index = index
        End Sub

        Public ReadOnly Property Controls As Controls
            Get
                Return New Controls(owner.AllControls.Where(Function(c) c.Section = index))
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                ' This gives the enumeration member's name, such as "acDetail", where Access gives
                ' the section's own Name, such as "Detail".
                Return index.ToString()
            End Get
        End Property

        Public Property ForceNewPage As Integer
            Get
                Return owner.SectionValue(Of Integer)(index, "ForceNewPage")
            End Get
            Set(value As Integer)
                owner.SetSectionValue(index, "ForceNewPage", value)
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return owner.SectionValue(Of Integer)(index, "Height")
            End Get
            Set(value As Integer)
                owner.SetSectionValue(index, "Height", value)
            End Set
        End Property

        Public Property InSelection As Boolean
            Get
                Return owner.SectionValue(Of Boolean)(index, "InSelection")
            End Get
            Set(value As Boolean)
                owner.SetSectionValue(index, "InSelection", value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return owner.SectionValue(Of Boolean)(index, "Visible", True)
            End Get
            Set(value As Boolean)
                owner.SetSectionValue(index, "Visible", value)
            End Set
        End Property
    End Class

    Public Class Section
        Inherits _Section
        Friend Sub New(ByVal owner As _Form3, ByVal index As AcSection)
            MyBase.New(owner, index)
        End Sub
    End Class

    ''' <summary>A form (or a datasheet: a table or query open in datasheet view).</summary>
    Public Class _Form3
        Inherits PropertyHolder

        Friend Application As _Application
        Friend ObjectType As AcObjectType = AcObjectType.acForm
        Friend ReadOnly AllControls As New List(Of Control)
        Friend ReadOnly SectionValues As New Dictionary(Of AcSection, Dictionary(Of String, Object))
        ' A datasheet's rows, and its current one (0-based).
        Private rows As List(Of Object())
        Private columns As List(Of String)
        Private currentRow As Integer

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public Property RecordSource As String
            Get
                Return GetValue(Of String)("RecordSource", "")
            End Get
            Set(value As String)
                SetValue("RecordSource", value)
                Dirty = True
            End Set
        End Property

        Public Property Caption As String
            Get
                Return GetValue(Of String)("Caption", "")
            End Get
            Set(value As String)
                SetValue("Caption", value)
            End Set
        End Property

        Public Property DefaultView As Integer
            Get
                Return GetValue(Of Integer)("DefaultView")
            End Get
            Set(value As Integer)
                SetValue("DefaultView", value)
            End Set
        End Property

        Public Property Filter As String
            Get
                Return GetValue(Of String)("Filter", "")
            End Get
            Set(value As String)
                SetValue("Filter", value)
            End Set
        End Property

        Public Property FilterOn As Boolean
            Get
                Return GetValue(Of Boolean)("FilterOn")
            End Get
            Set(value As Boolean)
                SetValue("FilterOn", value)
            End Set
        End Property

        Public Property FilterOnLoad As Boolean
            Get
                Return GetValue(Of Boolean)("FilterOnLoad")
            End Get
            Set(value As Boolean)
                SetValue("FilterOnLoad", value)
            End Set
        End Property

        Public Property OrderBy As String
            Get
                Return GetValue(Of String)("OrderBy", "")
            End Get
            Set(value As String)
                SetValue("OrderBy", value)
            End Set
        End Property

        Public Property OrderByOn As Boolean
            Get
                Return GetValue(Of Boolean)("OrderByOn")
            End Get
            Set(value As Boolean)
                SetValue("OrderByOn", value)
            End Set
        End Property

        ''' <summary>Changed since opened (design) or a record being edited.</summary>
        Public Property Dirty As Boolean
        Public Property Modal As Boolean

        ''' <summary>A table's datasheet shows its totals row (Totals); saving its layout keeps it as the table's TotalsRow.</summary>
        Friend Property TotalsRow As Boolean
            Get
                Return GetValue(Of Boolean)("TotalsRow")
            End Get
            Set(value As Boolean)
                SetValue("TotalsRow", value)
            End Set
        End Property

        Public Property CurrentView As AcCurrentView

        ''' <summary>The current record's number (1-based) in a datasheet.</summary>
        Public Property CurrentRecord As Integer
            Get
                Return currentRow + 1
            End Get
            Set(value As Integer)
                currentRow = value - 1
            End Set
        End Property

        ''' <summary>The first selected row (1-based).</summary>
        Public Property SelTop As Integer
            Get
                Return currentRow + 1
            End Get
            Set(value As Integer)
                currentRow = value - 1
            End Set
        End Property

        ''' <summary>The control that has the focus: the datasheet's column that was last found or set.</summary>
        Public Property ActiveControl As Control

        Public ReadOnly Property Controls As Controls
            Get
                Return New Controls(AllControls)
            End Get
        End Property

        ''' <summary>The number of controls.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return AllControls.Count
            End Get
        End Property

        Public ReadOnly Property Section(ByVal index As Object) As Section
            Get
                ' Any number is accepted here, and one with no section gives an empty section
                ' without error, where Access raises an error; a section name, which Access also
                ' accepts, fails the CInt conversion here.
                Return New Section(Me, CType(CInt(index), AcSection))
            End Get
        End Property

        Friend Function SectionValue(Of T)(ByVal index As AcSection, ByVal name As String, Optional ByVal unset As T = Nothing) As T
            Dim values As Dictionary(Of String, Object) = Nothing
            Dim value As Object = Nothing
            If SectionValues.TryGetValue(index, values) AndAlso values.TryGetValue(name, value) Then Return CType(value, T)
            Return unset
        End Function

        Friend Sub SetSectionValue(ByVal index As AcSection, ByVal name As String, ByVal value As Object)
            If Not SectionValues.ContainsKey(index) Then SectionValues(index) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            SectionValues(index)(name) = value
            Dirty = True
        End Sub

        ''' <summary>Adds a control to a section (as the learner does in design view).</summary>
        Friend Function AddControl(ByVal type As AcControlType, ByVal section As AcSection, ByVal name As String) As Control
            Dim control As Control = Control.Create(type)
            control.ControlType = type
            control.Section = section
            control.Name = name
            control.Owner = Me
            AllControls.Add(control)
            Dirty = True
            Return control
        End Function

        Friend ReadOnly Property IsDatasheet As Boolean
            Get
                Return rows IsNot Nothing
            End Get
        End Property

        Friend Function CellValue(ByVal column As String) As Object
            Dim c As Integer = columns.FindIndex(Function(n) String.Equals(n, column, StringComparison.OrdinalIgnoreCase))
            If c < 0 OrElse currentRow < 0 OrElse currentRow >= rows.Count Then Return Nothing
            Return rows(currentRow)(c)
        End Function

        ''' <summary>Makes the first row holding the value the current record.</summary>
        Friend Sub FindRow(ByVal value As String, ByVal match As AcFindMatch, ByVal matchCase As Boolean)
            If rows Is Nothing Then Return
            Dim comparison As StringComparison = If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For r As Integer = 0 To rows.Count - 1
                For c As Integer = 0 To columns.Count - 1
                    Dim cell As String = Convert.ToString(rows(r)(c))
                    If (match = AcFindMatch.acEntire AndAlso String.Equals(cell, value, comparison)) OrElse
                       (match = AcFindMatch.acStart AndAlso cell.StartsWith(value, comparison)) OrElse
                       (match = AcFindMatch.acAnywhere AndAlso cell.IndexOf(value, comparison) >= 0) Then
                        currentRow = r
                        ActiveControl = AllControls(c)
                        Return
                    End If
                Next
            Next
        End Sub

        Friend Overridable ReadOnly Property Kind As String
            Get
                Return "Form"
            End Get
        End Property

        ''' <summary>Writes the definition into the database.</summary>
        Friend Sub SaveDefinition()
            ' A table's layout: Access keeps TotalsRow once the totals row has been shown.
            If ObjectType = AcObjectType.acTable AndAlso Values.ContainsKey("TotalsRow") Then
                Application.RequireDatabase().SetFieldProperty(Name, "", "TotalsRow", TotalsRow)
            End If
            If ObjectType <> AcObjectType.acForm AndAlso ObjectType <> AcObjectType.acReport Then Return
            Dim root As New XElement(Kind)
            Store(root)
            For Each pair As KeyValuePair(Of AcSection, Dictionary(Of String, Object)) In SectionValues
                Dim element As New XElement("Section", New XAttribute("Index", CInt(pair.Key)))
                For Each value As KeyValuePair(Of String, Object) In pair.Value
                    element.SetAttributeValue(value.Key, Convert.ToString(value.Value, Globalization.CultureInfo.InvariantCulture))
                Next
                root.Add(element)
            Next
            For Each control As Control In AllControls
                Dim element As New XElement("Control")
                control.Store(element)
                For Each condition As FormatCondition In control.FormatConditions
                    element.Add(New XElement("FormatCondition", New XAttribute("Type", CInt(condition.Type)), New XAttribute("Operator", CInt(condition.Operator)),
                                             New XAttribute("Expression1", If(condition.Expression1, "")), New XAttribute("ForeColor", condition.ForeColor)))
                Next
                root.Add(element)
            Next
            StoreMore(root)
            Application.RequireDatabase().SaveObject(ObjectType, Name, root.ToString())
            Dirty = False
        End Sub

        Friend Overridable Sub StoreMore(ByVal root As XElement)
        End Sub

        Friend Overridable Sub LoadMore(ByVal root As XElement)
        End Sub

        Friend Sub LoadDefinition(ByVal application As _Application, ByVal type As AcObjectType, ByVal name As String)
            Me.Application = application
            ObjectType = type
            Dim definition As String = application.RequireDatabase().ObjectDefinition(type, name)
            Me.Name = name
            If definition Is Nothing Then Return
            Dim root As XElement = XElement.Parse(definition)
            Load(root)
            Me.Name = name
            For Each element As XElement In root.Elements("Section")
                Dim index As AcSection = CType(CInt(element.Attribute("Index").Value), AcSection)
                For Each a As XAttribute In element.Attributes()
                    If a.Name.LocalName <> "Index" Then SetSectionValue(index, a.Name.LocalName, a.Value)
                Next
            Next
            For Each element As XElement In root.Elements("Control")
                Dim control As Control = Control.Create(CType(CInt(If(element.Attribute("ControlType")?.Value, "109")), AcControlType))
                control.Load(element)
                For Each condition As XElement In element.Elements("FormatCondition")
                    control.FormatConditions.Add(CType(CInt(condition.Attribute("Type").Value), AcFormatConditionType), CType(CInt(condition.Attribute("Operator").Value), AcFormatConditionOperator),
                                                 condition.Attribute("Expression1").Value).ForeColor = CInt(condition.Attribute("ForeColor").Value)
                Next
                control.Owner = Me
                AllControls.Add(control)
            Next
            LoadMore(root)
            Dirty = False
        End Sub

        Friend Shared Function LoadForm(ByVal application As _Application, ByVal name As String) As Form
            Dim form As New Form()
            form.LoadDefinition(application, AcObjectType.acForm, name)
            Return form
        End Function

        ''' <summary>A table or query in datasheet view: a text box per column, and the rows.</summary>
        Friend Shared Function Datasheet(ByVal application As _Application, ByVal type As AcObjectType, ByVal name As String) As Form
            Dim sheet As New Form With {.Application = application, .ObjectType = type}
            sheet.Name = name
            Dim records As Recordset = application.RequireDatabase().OpenRecordset(name)
            sheet.columns = New List(Of String)
            sheet.rows = New List(Of Object())
            For Each f As Field In records.Fields
                sheet.columns.Add(f.Name)
                Dim box As Control = sheet.AddControl(AcControlType.acTextBox, AcSection.acDetail, f.Name)
                box.ControlSource = f.Name
            Next
            Do While Not records.EOF
                sheet.rows.Add((From f As Field In records.Fields Select f.Value).ToArray())
                records.MoveNext()
            Loop
            ' Its subdatasheet (SubdatasheetName "Table.x" or "Query.x") is a subform control after the columns.
            Dim subdatasheet As String = CStr(application.RequireDatabase().FieldProperty(name, "", "SubdatasheetName"))
            If subdatasheet IsNot Nothing AndAlso Not subdatasheet.StartsWith("[") Then sheet.AddControl(AcControlType.acSubform, AcSection.acDetail, subdatasheet).SourceObject = subdatasheet
            If type = AcObjectType.acTable Then
                Dim totals As Object = application.RequireDatabase().FieldProperty(name, "", "TotalsRow")
                If totals IsNot Nothing Then sheet.TotalsRow = CBool(totals)
            End If
            ' The focus is on the first column of the first record.
            sheet.ActiveControl = sheet.AllControls.FirstOrDefault()
            sheet.Dirty = False
            Return sheet
        End Function
    End Class

    Public Class GroupLevel
        Inherits PropertyHolder

        Public Property ControlSource As String
            Get
                Return GetValue(Of String)("ControlSource", "")
            End Get
            Set(value As String)
                SetValue("ControlSource", value)
            End Set
        End Property

        Public Property SortOrder As Boolean
            Get
                Return GetValue(Of Boolean)("SortOrder")
            End Get
            Set(value As Boolean)
                SetValue("SortOrder", value)
            End Set
        End Property

        Public Property GroupHeader As Boolean
            Get
                Return GetValue(Of Boolean)("GroupHeader")
            End Get
            Set(value As Boolean)
                SetValue("GroupHeader", value)
            End Set
        End Property

        Public Property GroupFooter As Boolean
            Get
                Return GetValue(Of Boolean)("GroupFooter")
            End Get
            Set(value As Boolean)
                SetValue("GroupFooter", value)
            End Set
        End Property
    End Class

    Public Class Form
        Inherits _Form3
    End Class

    Public Class _Report3
        Inherits Form

        Friend ReadOnly GroupLevels As New List(Of GroupLevel)

        ''' <summary>The print margins and columns (PRTMIP): 28 bytes, margins in twips first (left, top, right, bottom).</summary>
        Public Property PrtMip As Object
            Get
                Dim saved As String = GetValue(Of String)("PrtMip", "")
                If saved = "" Then
                    Dim bytes(27) As Byte
                    For i As Integer = 0 To 3
                        BitConverter.GetBytes(1440).CopyTo(bytes, i * 4)
                    Next
                    Return bytes
                End If
                Return Convert.FromBase64String(saved)
            End Get
            Set(value As Object)
                SetValue("PrtMip", Convert.ToBase64String(CType(value, Byte())))
                Dirty = True
            End Set
        End Property

        Public ReadOnly Property GroupLevel(ByVal index As Integer) As GroupLevel
            Get
                ' A negative number throws the list's ArgumentOutOfRangeException here instead of
                ' this COM error, where Access raises its invalid group level error.
                If index >= GroupLevels.Count Then Throw New COMException("You entered a group level number that is invalid.", &H800A0845)
                Return GroupLevels(index)
            End Get
        End Property

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "Report"
            End Get
        End Property

        Friend Overrides Sub StoreMore(ByVal root As XElement)
            For Each level As GroupLevel In GroupLevels
                Dim element As New XElement("GroupLevel")
                level.Store(element)
                root.Add(element)
            Next
        End Sub

        Friend Overrides Sub LoadMore(ByVal root As XElement)
            For Each element As XElement In root.Elements("GroupLevel")
                Dim level As New GroupLevel()
                level.Load(element)
                GroupLevels.Add(level)
            Next
        End Sub

        Friend Shared Function LoadReport(ByVal application As _Application, ByVal name As String) As Report
            Dim report As New Report()
            report.LoadDefinition(application, AcObjectType.acReport, name)
            Return report
        End Function
    End Class

    Public Class Report3
        Inherits _Report3
    End Class

    Public Class Report
        Inherits Report3
    End Class

    Public Class Forms
        Implements IEnumerable
        Protected ReadOnly items As List(Of Form)

        Friend Sub New(ByVal items As IEnumerable(Of Form))
            Me.items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Form
            Get
                If TypeOf index Is String Then
                    Dim found As Form = items.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("Access can't find the form '" & CStr(index) & "'.", &H800A09A6)
                    Return found
                End If
                ' A number outside the list throws ArgumentOutOfRangeException here, where Access
                ' raises a COM error.
                Return items(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class Reports
        Implements IEnumerable
        Private ReadOnly items As List(Of Report)

        Friend Sub New(ByVal items As IEnumerable(Of Report))
            Me.items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Report
            Get
                If TypeOf index Is String Then
                    Dim found As Report = items.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("Access can't find the report '" & CStr(index) & "'.", &H800A09AE)
                    Return found
                End If
                ' A number outside the list throws ArgumentOutOfRangeException here, where Access
                ' raises a COM error.
                Return items(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

End Namespace
