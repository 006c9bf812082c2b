' Stand-in for the Infragistics grid controls, which cannot be had here: the grid objects that the
' handlers reach late-bound (grid, band, row, cell, column, drop-down list with its selected row,
' cell event args), bound to the EDD's DataRows, and the UltraCombo with the Appearance and layout
' types that the sign dialog's designer sets. UltraCombo is a ComboBox that really lists its DataSource.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Infragistics.Win

    Public Enum UIElementBorderStyle
        Solid
        Dotted
    End Enum

    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum GradientStyle
        Vertical
        Horizontal
    End Enum

    Public Enum GradientAlignment
        Element
    End Enum

    Public Enum TextTrimming
        EllipsisCharacter
    End Enum

    Public Enum HeaderStyle
        WindowsXPCommand
    End Enum

    Public Class Appearance
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property BorderColor As Color
        Public Property ForeColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BackGradientAlignment As GradientAlignment
        Public Property TextTrimming As TextTrimming
        Public Property TextHAlignAsString As String
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinGrid

    Public Enum CellClickAction
        EditAndSelectText
    End Enum

    Public Enum HeaderClickAction
        SortSingle
    End Enum

    Public Enum ScrollBounds
        ScrollToFill
    End Enum

    Public Enum ScrollStyle
        Immediate
    End Enum

    Public Enum ViewStyleBand
        OutlookGroupBy
    End Enum

    Public Enum UltraComboStyle
        DropDown
        DropDownList
    End Enum

    Public Enum PerformAutoSizeType
        VisibleRows
    End Enum

    ''' <summary>A grid showing one EDD table: Name is the table's name, DataSource its view.</summary>
    Public Class UltraGrid
        Public Name As String
        Public DataSource As DataView
        Public ReadOnly Band As UltraGridBand

        Public Sub New(ByVal table As DataTable)
            Name = table.TableName
            DataSource = table.DefaultView
            Band = New UltraGridBand(table)
        End Sub

        Public Function Row(ByVal dataRow As DataRow) As UltraGridRow
            Return New UltraGridRow(dataRow, Band)
        End Function
    End Class

    Public Class UltraGridBand
        Public ReadOnly Key As String
        Public ReadOnly Columns As New ColumnsCollection
        Public ReadOnly SortedColumns As New SortedColumnsCollection

        Public Sub New(ByVal table As DataTable)
            Key = table.TableName
            For Each column As DataColumn In table.Columns
                Columns.Add(New UltraGridColumn With {.Key = column.ColumnName})
            Next
        End Sub

        Public Sub PerformAutoResizeColumns(ByVal sortedOnly As Boolean, ByVal type As PerformAutoSizeType)
        End Sub
    End Class

    Public Class ColumnsCollection
        Inherits List(Of UltraGridColumn)

        Default Public Overloads ReadOnly Property Item(ByVal key As String) As UltraGridColumn
            Get
                Return Find(Function(c) c.Key = key)
            End Get
        End Property

        Public Shadows Function GetEnumerator() As ColumnEnumerator
            Return New ColumnEnumerator(Me)
        End Function
    End Class

    Public Class ColumnEnumerator
        Private ReadOnly _Columns As List(Of UltraGridColumn)
        Private _Index As Integer = -1

        Public Sub New(ByVal columns As List(Of UltraGridColumn))
            _Columns = columns
        End Sub

        Public Function MoveNext() As Boolean
            _Index += 1
            Return _Index < _Columns.Count
        End Function

        Public ReadOnly Property Current As UltraGridColumn
            Get
                Return _Columns(_Index)
            End Get
        End Property
    End Class

    Public Class SortedColumnsCollection
        Inherits List(Of String)

        Public Overloads Sub Add(ByVal key As String, ByVal descending As Boolean)
            Add(key)
        End Sub
    End Class

    Public Class UltraGridColumn
        Public Key As String
        Public Hidden As Boolean
        ''' <summary>The column's drop-down list (Nothing where it has none).</summary>
        Public ValueList As UltraDropDown
    End Class

    ''' <summary>A drop-down list of lookup rows; SelectedRow is the one picked.</summary>
    Public Class UltraDropDown
        Public SelectedRow As UltraGridRow
    End Class

    Public Class UltraGridRow
        Public ReadOnly Band As UltraGridBand
        Public ReadOnly ListObject As DataRowView
        Public ReadOnly Cells As CellsCollection

        Public Sub New(ByVal row As DataRow, ByVal band As UltraGridBand)
            Me.Band = band
            ListObject = row.Table.DefaultView.Cast(Of DataRowView).FirstOrDefault(Function(v) v.Row Is row)
            Cells = New CellsCollection(Me, row)
        End Sub
    End Class

    Public Class CellsCollection
        Private ReadOnly _Row As UltraGridRow
        Private ReadOnly _DataRow As DataRow

        Public Sub New(ByVal row As UltraGridRow, ByVal dataRow As DataRow)
            _Row = row
            _DataRow = dataRow
        End Sub

        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridCell
            Get
                If _Row.Band.Columns(key) Is Nothing Then Throw New ArgumentException("The band has no column " & key)
                Return New UltraGridCell(_Row, _DataRow, _Row.Band.Columns(key))
            End Get
        End Property
    End Class

    ''' <summary>A cell bound to its DataRow: setting Value writes the row, which raises the table's ColumnChanged.</summary>
    Public Class UltraGridCell
        Public ReadOnly Row As UltraGridRow
        Public ReadOnly Column As UltraGridColumn
        Private ReadOnly _DataRow As DataRow

        Public Sub New(ByVal row As UltraGridRow, ByVal dataRow As DataRow, ByVal column As UltraGridColumn)
            Me.Row = row
            Me.Column = column
            _DataRow = dataRow
        End Sub

        Public Property Value As Object
            Get
                Return _DataRow(Column.Key)
            End Get
            Set(ByVal value As Object)
                _DataRow(Column.Key) = If(value Is Nothing, DBNull.Value, value)
            End Set
        End Property
    End Class

    Public Class CellEventArgs
        Inherits EventArgs
        Public ReadOnly Cell As UltraGridCell

        Public Sub New(ByVal cell As UltraGridCell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class InitializeLayoutEventArgs
        Inherits EventArgs
    End Class

    Public Class CheckedListSettings
        Public Property CheckStateMember As String
    End Class

    Public Class GroupByBox
        Public Property Appearance As Appearance
        Public Property BandLabelAppearance As Appearance
        Public Property PromptAppearance As Appearance
        Public Property BorderStyle As UIElementBorderStyle
    End Class

    Public Class UltraGridOverride
        Public Property ActiveCellAppearance As Appearance
        Public Property ActiveRowAppearance As Appearance
        Public Property CardAreaAppearance As Appearance
        Public Property CellAppearance As Appearance
        Public Property GroupByRowAppearance As Appearance
        Public Property HeaderAppearance As Appearance
        Public Property RowAppearance As Appearance
        Public Property TemplateAddRowAppearance As Appearance
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property RowSelectors As DefaultableBoolean
    End Class

    Public Class UltraGridLayout
        Public Property Appearance As Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public ReadOnly Property GroupByBox As New GroupByBox
        Public ReadOnly Property Override As New UltraGridOverride
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Public Property ViewStyleBand As ViewStyleBand
        Public Bands As New List(Of UltraGridBand)
    End Class

    ''' <summary>A combo box over a DataTable: it lists the ValueMember column of its DataSource's rows.</summary>
    Public Class UltraCombo
        Inherits ComboBox
        Implements System.ComponentModel.ISupportInitialize

        Public Event InitializeLayout(ByVal sender As Object, ByVal e As InitializeLayoutEventArgs)
        Public ReadOnly Property CheckedListSettings As New CheckedListSettings
        Public ReadOnly Property DisplayLayout As New UltraGridLayout

        Public Shadows Property DropDownStyle As UltraComboStyle
            Get
                Return If(MyBase.DropDownStyle = ComboBoxStyle.DropDownList, UltraComboStyle.DropDownList, UltraComboStyle.DropDown)
            End Get
            Set(ByVal value As UltraComboStyle)
                MyBase.DropDownStyle = If(value = UltraComboStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
            End Set
        End Property

        Public Shadows Property DataSource As Object
            Get
                Return MyBase.DataSource
            End Get
            Set(ByVal value As Object)
                DisplayLayout.Bands.Clear()
                DisplayLayout.Bands.Add(New UltraGridBand(CType(value, DataTable)))
                If BindingContext Is Nothing Then BindingContext = New BindingContext
                MyBase.DataSource = value
                RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs)
            End Set
        End Property

        Public Shadows Property ValueMember As String
            Get
                Return MyBase.ValueMember
            End Get
            Set(ByVal value As String)
                DisplayMember = value
                MyBase.ValueMember = value
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
