Option Explicit On

Imports DLL_Prescription

Public Class LayoutTests

    Public Sub New()
        Db.Reload()
    End Sub

    <Fact>
    Public Sub AddPresDetailColumns_BindsQuantityAtColumn10AndBrandCombo()
        Dim dg As New DataGridView
        ' The brand combo lists exactly the brands passed in, in the same order.
        Call New clsPrescription("tc", 0).AddPresDetailColumns(dg, {"農本方", "其他"}, {"克"}, "lt", "1")

        Assert.Equal("presDtl_qty", dg.Columns(10).DataPropertyName)
        Dim brand = Assert.IsType(Of DataGridViewComboBoxColumn)(dg.Columns("presDtl_brand_tc"))
        Assert.Equal(New Object() {"農本方", "其他"}, brand.Items.Cast(Of Object).ToArray)
    End Sub

    <Fact>
    Public Sub RefreshPresList_UnknownConsultation_EmptyWithColumns()
        ' An unknown consultation still yields the table's columns, which the other tests use to
        ' add prescription rows to empty views.
        Dim dt As DataTable = New clsPrescription("tc", 0).RefreshPresList("NONE").DataTable

        Assert.Equal(0, dt.Rows.Count)
        Assert.True(dt.Columns.Contains("pres_id") And dt.Columns.Contains("disp_at_site") And dt.Columns.Contains("pres_day"))
    End Sub
End Class
