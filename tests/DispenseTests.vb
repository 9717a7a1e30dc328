Option Explicit On

Imports DLL_Connection
Imports DLL_Prescription

''' <summary>
''' xUnit builds a new instance for each test. Every test therefore starts from the reloaded
''' database and the four empty views the constructor reads, and adds its own rows to those views
''' before calling SeparateToDisp.
''' </summary>
Public Class DispenseTests

    Private cls As New clsPrescription("tc", 0)
    Private dvList As DataView
    Private dvDtl As DataView
    Private dvDispList As DataView
    Private dvDispDtl As DataView

    ''' <summary>
    ''' Registration R1 of today at L1, herbs H1 (kept in g(conc), ratio 5), H2 (grams) and H3
    ''' (qian), and the empty tables of consultation C1 as the screen loads them.
    ''' </summary>
    Public Sub New()
        Db.Reload()
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H2", "克", 1, 0)
        AddHerb("H3", "錢", 1, 0)
        AddReg("R1", "L1")
        ' The views are read before any row exists, so the tests get the column layout of C1's
        ' empty tables and add prescription rows to them by hand.
        dvList = cls.RefreshPresList("C1").DataView
        dvDtl = cls.RefreshPresDtl("C1").DataView
        dvDispList = cls.GetDispList("C1").DataView
        dvDispDtl = cls.GetDispDetail("C1").DataView
    End Sub

    ''' <summary>
    ''' Wraps SeparateToDisp with the four views and fixed arguments. In the machine test, the 8 and
    ''' 5 fit batches of at most 8 packs and 5 g(conc) per pack.
    ''' </summary>
    Private Function Separate(ByVal psDispUnit As String, ByVal pbMechine As Boolean) As Boolean
        Return cls.SeparateToDisp(dvList, dvDtl, dvDispList, dvDispDtl, psDispUnit, pbMechine, 8, 5, "C1", "R1", "PAT1", cls.RefreshItemList(0, 0, "S1").DataTable)
    End Function

    <Fact>
    Public Sub SeparateToDisp_MachineOff_OneDispensePerPrescriptionInTheDispensingUnit()
        AddPres(dvList.Table, "C1-P01", 5, 2, 1)
        AddDtl(dvDtl.Table, "C1-P01", "H1", 9, "克", 5)
        AddDtl(dvDtl.Table, "C1-P01", "H2", 6, "克", 1, 0)
        AddDtl(dvDtl.Table, "C1-P01", "H3", 2, "錢", 1, 0)

        ' Each case is the dispensing unit, the expected H2 line and the expected H3 line. Over 5
        ' days, 6 g of H2 makes 30 g (10 qian at 3 g to the qian) and 2 qian of H3 makes 10 qian
        ' (30 g). Unit 0 keeps each herb's own unit, 1 gives grams and 2 gives qian. H1's 9 g a
        ' day become 45 g, which is 9 g(conc) at ratio 5. The pack total is 5 days × 2 times × 1
        ' pack = 10, and a single D01 row after each pass shows a repeat call replaces earlier
        ' output.
        For Each sCase As String() In New String()() {New String() {"0", "30 克", "10 錢"}, New String() {"1", "30 克", "30 克"}, New String() {"2", "10 錢", "10 錢"}}
            Assert.True(Separate(sCase(0), False))
            Assert.Equal({"C1-D01|1|10"}, dvDispList.Table.Rows.Cast(Of DataRow).Select(Function(r) r("dispense_id") & "|" & r("dispense_no") & "|" & r("dispense_total_pack")).ToArray)
            Assert.Equal({"9 克(濃)", sCase(1), sCase(2)}, dvDispDtl.Table.Rows.Cast(Of DataRow).Select(Function(r) r("dispenseDtl_pres_qty") & " " & r("dispenseDtl_unit_tc")).ToArray)
        Next
    End Sub

    <Fact>
    Public Sub SeparateToDisp_MachineOn_SplitsIntoBatches()
        AddPres(dvList.Table, "C1-P01", 3, 2, 1)
        AddDtl(dvDtl.Table, "C1-P01", "H1", 24, "克(濃)", 5)
        cls.UpdatePresList(dvList, dvDtl)

        ' 24 g(conc) a day over 2 times is 12 a dose, which needs 3 packs of 5. 3 packs × 2 times
        ' × 3 days make 18 packs, split into batches of 8, 8 and 2. The 72 g(conc) in all is
        ' shared 32, 32 and 8 in the same proportion.
        Assert.True(Separate("0", True))
        Assert.Equal({"1|8", "2|8", "3|2"}, dvDispList.Table.Rows.Cast(Of DataRow).Select(Function(r) r("dispense_no") & "|" & r("dispense_total_pack")).ToArray)
        Assert.Equal({"32", "32", "8"}, Col(dvDispDtl.Table, "dispenseDtl_pres_qty"))
    End Sub

    <Fact>
    Public Sub SeparateToDisp_PresIdWithoutP_Throws()
        AddPres(dvList.Table, "C1-X01", 5, 2, 1)
        AddDtl(dvDtl.Table, "C1-X01", "H1", 9, "克", 5)

        ' An id without the P segment, here C1-X01, makes SeparateToDisp throw; any exception type
        ' satisfies the assertion.
        Assert.ThrowsAny(Of Exception)(Function() Separate("0", False))
    End Sub

    <Fact>
    Public Sub Dispenses_SaveReadKeepStatusAndDelete()
        AddPres(dvList.Table, "C1-P01", 5, 2, 1)
        AddPres(dvList.Table, "C1-P02", 1, 1, 1)
        AddDtl(dvDtl.Table, "C1-P01", "H1", 9, "克", 5)
        AddDtl(dvDtl.Table, "C1-P02", "H2", 6, "克", 1, 0)
        Separate("0", False)

        ' The two prescriptions become C1-D01 and C1-D02, each with its detail row at L1, the
        ' location of registration R1.
        Assert.True(cls.Full_SaveDispense("C1", "PAT1", "R1", "陳", "CMP1", dvDispList, dvDispDtl, "me", Now, 0, New clsDB))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM dispense_detail WHERE location_id = 'L1'"))
        Exec("UPDATE dispense SET regStatus_id = 9 WHERE dispense_id = 'C1-D02'")
        Dim dvStatus As DataView = cls.GetDispenseStatus("C1")
        ' New dispenses carry status 7, so the list reads 7 and the 9 set by hand just before.
        Assert.Equal({"7", "9"}, Col(dvStatus.Table, "regStatus_id"))

        Assert.True(cls.DeleteDispense("C1", New clsDB))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM dispense") + Scalar("SELECT COUNT(*) FROM dispense_detail"))
        ' Saving again with True and the status view read before the delete puts each dispense
        ' back with its earlier status instead of 7.
        Assert.True(cls.Full_SaveDispense("C1", "PAT1", "R1", "陳", "CMP1", dvDispList, dvDispDtl, "me", Now, 0, New clsDB, True, dvStatus))
        Assert.Equal({"C1-D01|7", "C1-D02|9"}, cls.GetDispList("C1").DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("dispense_id") & "|" & r("regStatus_id")).ToArray)

        Assert.True(cls.DeleteDispense("C1", New clsDB))
        ' The header-then-detail pair of calls gives the same herbs as the full save.
        Assert.True(cls.SaveDispense("C1", "PAT1", "R1", "陳", "CMP1", dvDispList, "me", Now, New clsDB))
        Assert.True(cls.SaveDispenseDetail("C1", "PAT1", "R1", "陳", "CMP1", dvDispDtl, "me", Now, 0, New clsDB))
        Assert.Equal({"H1", "H2"}, Col(cls.GetDispDetail("C1").DataTable, "herb_id"))
    End Sub
End Class
