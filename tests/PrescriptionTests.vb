Option Explicit On

Imports DLL_Connection
Imports DLL_Prescription

Public Class PrescriptionTests

    Private cls As New clsPrescription("tc", 0)
    Private dvList As DataView
    Private dvDtl As DataView

    ''' <summary>
    ''' Consultation C1 of registration R1 at L1, as the screen builds it in the tables of an empty
    ''' load: C1-P01 with 9 g of H1 and 6 g of H2, C1-P02 with no herbs.
    ''' </summary>
    Public Sub New()
        Db.Reload()
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H2", "克(濃)", 5)
        AddReg("R1", "L1")
        dvList = cls.RefreshPresList("C1").DataView
        dvDtl = cls.RefreshPresDtl("C1").DataView
        ' P01 gets DBNull as its disp_at_site, which the two save paths below store differently.
        AddPres(dvList.Table, "C1-P01", 3, 2, 1, , DBNull.Value)
        AddPres(dvList.Table, "C1-P02", 3, 2, 1)
        AddDtl(dvDtl.Table, "C1-P01", "H1", 9, "克", 5)
        AddDtl(dvDtl.Table, "C1-P01", "H2", 6, "克", 5)
    End Sub

    ''' <summary>
    ''' Fixed arguments for one full save of C1; only the frequent-item table differs between tests.
    ''' </summary>
    Private Function FullSave(ByVal dtFreqItem As DataTable) As Boolean
        Return cls.Full_SavePrescription("C1", "PAT1", "R1", "S1", "陳", "陈", "Chan", "CMP1", dvList, dvDtl, "me", Now, 0, New clsDB, "", dtFreqItem, False, True)
    End Function

    <Fact>
    Public Sub LoadConsultation_SplitsRedispenseAndReadsStockAtLocation()
        ' Stock at L2 is ignored because R1 is registered at L1.
        AddStock("H1", "L1", 40)
        AddStock("H1", "L2", 99)
        Exec("INSERT INTO prescription (pres_id, consult_id, reg_id, pres_from_redispense) VALUES ('C2-P01', 'C2', 'R1', 0), ('C2-P02', 'C2', 'R1', 1)")
        Exec("INSERT INTO prescription_detail (pres_id, consult_id, reg_id, herb_id, presDtl_order, presDtl_exp_cost) VALUES" & _
             " ('C2-P01', 'C2', 'R1', 'H1', 2, 12.5), ('C2-P01', 'C2', 'R1', 'H2', 1, 0)")

        ' Rows with pres_from_redispense 0 come from the default call, and rows with 1 from the
        ' call passing 1.
        Assert.Equal({"C2-P01"}, Col(cls.RefreshPresList("C2").DataTable, "pres_id"))
        Assert.Equal({"C2-P02"}, Col(cls.RefreshPresList("C2", 1).DataTable, "pres_id"))
        Dim dtDtl As DataTable = cls.RefreshPresDtl("C2").DataTable
        ' Details follow presDtl_order, so H2 (order 1) comes first. H2 has no stock row and reads
        ' 0; H1 reads 40 at L1.
        Assert.Equal({"H2", "H1"}, Col(dtDtl, "herb_id"))
        Assert.Equal({"0", "40"}, Col(dtDtl, "currentStk_herb_stk"))
        ' Only H1's row has a non-zero expected cost, so the count is 1.
        Assert.Equal(1, cls.GetPresDtlExpCount("C2"))
    End Sub

    <Fact>
    Public Sub FullSavePrescription_SavesOnceAfterDeleteAndCountsFrequentHerbs()
        Exec("INSERT INTO cmp_item_freq (staff_id, herb_id, freq_count) VALUES ('S1', 'H1', 4)")

        ' Deleting before each of two saves leaves a single copy. The frequent-item table is read
        ' again each time, so H1's count goes 4, 5, 6 and H2's new row reaches 2.
        For iSave As Integer = 1 To 2
            Assert.True(cls.DeletePrescription("C1", New clsDB))
            Assert.True(FullSave(cls.GetFreqItem("S1").DataTable))
        Next

        Dim dtList As DataTable = cls.RefreshPresList("C1", 1).DataTable
        Assert.Equal({"C1-P01"}, Col(dtList, "pres_id"))
        ' P02 has no herbs and is not saved. The saved header appears in the list read with 1, and
        ' this path stores 0 where P01 held DBNull.
        Assert.Equal("0", dtList.Rows(0)("disp_at_site").ToString)
        Assert.Equal({"H1", "H2"}, Col(cls.RefreshPresDtl("C1").DataTable, "herb_id"))
        Assert.Equal({"6", "2"}, Col(cls.GetFreqItem("S1").DataTable, "freq_count"))
    End Sub

    <Fact>
    Public Sub SavePrescriptionAndDetail_SaveHeadersWithHerbsAndAllDetails()
        ' SavePrescription also takes the detail view and saves only P01, the header with herbs.
        ' It stores 1 for disp_at_site where P01 held DBNull.
        Assert.True(cls.SavePrescription("C1", "PAT1", "R1", "陳", "陈", "Chan", "CMP1", dvList, dvDtl, "me", Now, New clsDB))
        Assert.True(cls.SavePrescriptionDetail("C1", "PAT1", "R1", "S1", "陳", "CMP1", dvDtl, "me", Now, 0, New clsDB))

        Dim dtList As DataTable = cls.RefreshPresList("C1").DataTable
        Assert.Equal({"C1-P01"}, Col(dtList, "pres_id"))
        Assert.Equal("1", dtList.Rows(0)("disp_at_site").ToString)
        Assert.Equal({"9", "6"}, Col(cls.RefreshPresDtl("C1").DataTable, "presDtl_qty"))
    End Sub

    <Fact>
    Public Sub DeletePrescription_RemovesRowsAndFailsOnAFailedStatement()
        Assert.True(FullSave(Nothing))

        Assert.True(cls.DeletePrescription("C1", New clsDB))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM prescription") + Scalar("SELECT COUNT(*) FROM prescription_detail"))
        ' Once a table is gone the delete returns False rather than throwing.
        Exec("DROP TABLE prescription_detail")
        Assert.False(cls.DeletePrescription("C1", New clsDB))
    End Sub

    <Fact>
    Public Sub FullSavePrescription_FailsHalfWayOnABlankQuantity()
        AddDtl(dvDtl.Table, "C1-P01", "H1", DBNull.Value, "克", 5)

        ' The blank quantity fails the detail save, yet the header written before it stays, so one
        ' prescription row remains.
        Assert.False(FullSave(Nothing))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM prescription"))
    End Sub

    <Fact>
    Public Sub FullSavePrescription_WithoutFrequencyTableRecordsNoFrequency()
        ' Passing Nothing for the frequency table leaves cmp_item_freq with no rows.
        Assert.True(FullSave(Nothing))

        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM cmp_item_freq"))
    End Sub

    <Fact>
    Public Sub SavePresReason_RecordsEachReasonOnce()
        Dim dvReason As DataView = cls.GetPresReason("C1").DataView
        ' Rows follow the reason table's column order, id then description, and come back in the
        ' order added.
        dvReason.Table.Rows.Add("R01", "超量")
        dvReason.Table.Rows.Add("R02", "孕婦")

        Assert.True(cls.SavePresReason("C1", "PAT1", "R1", "陳", "CMP1", dvReason, "me", Now, New clsDB))
        Assert.Equal({"超量", "孕婦"}, Col(cls.GetPresReason("C1").DataTable, "presReason_desc"))
    End Sub
End Class
