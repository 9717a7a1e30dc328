Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Builds one DataGridView column per call from its arguments and appends it to the given grid. The
''' optional arguments default to a hidden, editable, unsortable text box column with no format and
''' no alignment.
''' </summary>
Public Class clsOther

    ''' <summary>
    ''' Adds one column named and bound by psDataPropertyName. piType 3 is a combo box holding
    ''' psItems; any other type is a text box. A width of 0 keeps the default width.
    ''' </summary>
    Public Sub addColumn(ByVal pdgGrid As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, ByVal piWidth As Integer, _
                         Optional ByVal piType As Integer = 0, Optional ByVal pbVisible As Boolean = False, Optional ByVal pbReadOnly As Boolean = False, _
                         Optional ByVal piSortMode As Integer = 0, Optional ByVal psFormat As String = "", _
                         Optional ByVal pAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet, _
                         Optional ByVal psItems() As String = Nothing)
        Dim dgcColumn As DataGridViewColumn

        ' Only a piType of 3 gives a combo box column. A null psItems leaves the combo box with no
        ' items, and every other piType gives a text box column.
        If piType = 3 Then
            Dim dgcCombo As New DataGridViewComboBoxColumn
            If psItems IsNot Nothing Then
                dgcCombo.Items.AddRange(psItems)
            End If
            dgcColumn = dgcCombo
        Else
            dgcColumn = New DataGridViewTextBoxColumn
        End If

        ' The same string serves as the column's name and its bound field, so the column can be
        ' found by the name of the field it shows.
        dgcColumn.Name = psDataPropertyName
        dgcColumn.DataPropertyName = psDataPropertyName
        dgcColumn.HeaderText = psHeader
        ' A width of zero or less keeps the grid's default width.
        If piWidth > 0 Then
            dgcColumn.Width = piWidth
        End If
        dgcColumn.Visible = pbVisible
        dgcColumn.ReadOnly = pbReadOnly
        ' The integer is cast to the enum by value: the default 0 is NotSortable, 1 is Automatic
        ' and 2 is Programmatic.
        dgcColumn.SortMode = CType(piSortMode, DataGridViewColumnSortMode)
        dgcColumn.DefaultCellStyle.Format = psFormat
        dgcColumn.DefaultCellStyle.Alignment = pAlignment
        ' Columns.Add appends the column, so the calling order sets the column order.
        pdgGrid.Columns.Add(dgcColumn)
    End Sub
End Class
