Option Explicit On

Imports DLL_Connection
Imports DLL_Prescription

''' <summary>
''' ValidateCurrentStock and the stock helpers are checked against the constructor's 10 g(conc) of
''' H1 at L1. Pending and dispensed lines of two registrations are set against that stock.
''' </summary>
Public Class StockTests

    Private cls As New clsPrescription("tc", 0)

    ''' <summary>
    ''' At L1 today: H1 (g(conc), ratio 5) has 10 in stock, registration R2 has 3 pending, and this
    ''' registration R1 has 2 pending and 4 dispensed. H2 has no stock row at L1.
    ''' </summary>
    Public Sub New()
        Db.Reload()
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H2", "克(濃)", 5)
        AddReg("R1", "L1")
        AddReg("R2", "L1")
        AddStock("H1", "L1", 10)
        AddLine("R2-D01", "R2", "H1", 3, 0, "克(濃)", "未調配")
        AddLine("R1-D01", "R1", "H1", 2, 0, "克(濃)", "未調配")
        AddLine("R1-D02", "R1", "H1", 9, 4, "克(濃)", "已調配")
    End Sub

    Private Sub AddLine(ByVal psDispId As String, ByVal psReg As String, ByVal psHerb As String, ByVal pdPresQty As Double, ByVal pdDispQty As Double, _
                        ByVal psUnitTc As String, ByVal psStatus As String)
        ' The three names in u are stored in the line's tc, sc and en unit columns.
        Dim u() As String = Units(psUnitTc)
        ' Each line gets a dispense header and one detail row at L1; the detail's status text
        ' marks it pending or dispensed.
        Exec("INSERT INTO dispense (dispense_id, dispense_no, reg_id, disp_at_site) VALUES (@p0, 1, @p1, 1)", psDispId, psReg)
        Exec("INSERT INTO dispense_detail (dispense_id, dispense_no, herb_id, location_id, dispenseDtl_pres_qty, dispenseDtl_dispense_qty," & _
             " dispenseDtl_unit_tc, dispenseDtl_unit_sc, dispenseDtl_unit_en, dispenseDtl_status_tc) VALUES (@p0, 1, @p1, 'L1', @p2, @p3, @p4, @p5, @p6, @p7)", _
             psDispId, psHerb, pdPresQty, pdDispQty, u(0), u(1), u(2), psStatus)
    End Sub

    ''' <summary>
    ''' ValidateCurrentStock of a one-day prescription of pdQty g(conc) of psHerb on piRows rows, with sPresItem.
    ''' </summary>
    Private Function Check(ByVal psHerb As String, ByVal pdQty As Double, ByVal pbIsRedispense As Boolean, ByVal pbReEdit As Boolean, ByVal pbBeforeAdjust As Boolean, _
                           Optional ByVal piDispAtSite As Integer = 1, Optional ByVal piRows As Integer = 1) As String
        Dim dvList As DataView = cls.RefreshPresList("C1").DataView
        Dim dvDtl As DataView = cls.RefreshPresDtl("C1").DataView
        AddPres(dvList.Table, "C1-P01", 1, 1, 1, , piDispAtSite)
        For iRow As Integer = 1 To piRows
            AddDtl(dvDtl.Table, "C1-P01", psHerb, pdQty, "克(濃)", 5)
        Next
        Dim sPresItem As String = ""
        ' The Boolean result is joined with sPresItem, so True alone means nothing is short. False
        ' is followed by a name (id) entry for each short herb.
        Return cls.ValidateCurrentStock(dvList, dvDtl, sPresItem, cls.RefreshItemList(0, 0, "S1").DataTable, "L1", "lt", pbIsRedispense, "R1", pbReEdit, pbBeforeAdjust) & sPresItem
    End Function

    <Fact>
    Public Sub ValidateCurrentStock_CountsPendingAndDispensedLinesByCase()
        ' Not re-editing: 10 less R2's 3 and R1's own 2 pending leaves 5, so 6 is short.
        Assert.Equal("False<H1甲 (H1)>" & vbCrLf, Check("H1", 6, False, False, False))
        ' Re-editing leaves out R1's own pending 2, so 10 less 3 is 7. That is enough for 6 but
        ' not for 10, and R1's dispensed 4 is not added back.
        Assert.Equal("True", Check("H1", 6, False, True, False))
        Assert.Equal("False<H1甲 (H1)>" & vbCrLf, Check("H1", 10, False, True, False))
        ' With pbBeforeAdjust, a quantity equal to the whole stock of 10 passes.
        Assert.Equal("True", Check("H1", 10, False, False, True))
        ' A prescription with disp_at_site 0 is not checked, so even 100 passes.
        Assert.Equal("True", Check("H1", 100, False, False, False, 0))
        ' Rows of the same herb are added together. Two rows of 2 make 4, within the 5 available;
        ' two rows of 3 make 6, over it.
        Assert.Equal("True", Check("H1", 2, False, False, False, 1, 2))
        Assert.Equal("False<H1甲 (H1)>" & vbCrLf, Check("H1", 3, False, False, False, 1, 2))
    End Sub

    <Fact>
    Public Sub ValidateCurrentStock_CountsAPendingLineInGramsInTheHerbsUnit()
        ' The 15 g line counts as 3 g(conc) at ratio 5, so 10 - 3 - 2 - 3 leaves 2, just enough.
        ' Counted as 15, it would fail.
        AddLine("R2-D02", "R2", "H1", 15, 0, "克", "未調配")

        Assert.Equal("True", Check("H1", 2, False, False, False))
    End Sub

    <Fact>
    Public Sub ValidateCurrentStock_HerbWithoutStockRowIsNotShort()
        ' H2 has no stock row at L1, and a herb without one is not reported short, even at 50.
        Assert.Equal("True", Check("H2", 50, False, False, False))
    End Sub

    <Fact>
    Public Sub StockInGrid_IsConvertedToEachRowsUnitLessPending()
        AddHerb("H3", "克(濃)", 5)
        AddStock("H3", "L1", 100)
        AddLine("R2-D03", "R2", "H3", 30, 0, "克(濃)", "未調配")
        Exec("INSERT INTO prescription_detail (pres_id, consult_id, reg_id, herb_id, presDtl_order, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en) VALUES" & _
             " ('C1-P01', 'C1', 'R1', 'H3', 1, '克', '克', 'g'), ('C1-P01', 'C1', 'R1', 'H3', 2, '克(濃)', '克(浓)', 'g(Conc.)')")
        Dim dtItem As DataTable = cls.RefreshItemList(0, 0, "S1").DataTable

        ' Each row's stock is shown in its own unit, so 100 g(conc) is 500 g in the gram row.
        ' Usable stock first takes off R2's pending 30, giving 70 g(conc) or 350 g.
        Dim dvDtl As DataView = cls.UpdateCurrStk(cls.RefreshPresDtl("C1").DataTable, dtItem, "L1")
        Assert.Equal({"500|350", "100|70"}, dvDtl.Table.Rows.Cast(Of DataRow).Select(Function(r) r("currentStk_herb_stk") & "|" & r("usable_stk")).ToArray)
        Assert.Equal(70.0, cls.GetCurrStkRef("H3", "L1"))
        ' fetchCurreStkRef returns pending quantities per herb at the location, here R2's 30.
        Assert.Equal({"30"}, cls.fetchCurreStkRef("L1").Select("herb_id = 'H3'").Select(Function(r) r("presDtl_qty").ToString).ToArray)
        Assert.Equal(500.0, cls.dConvCurrStk("H3", "克", 100, dtItem))
        Assert.Equal(100.0, cls.dConvCurrStk("H3", "克(濃)", 100, dtItem))
        ' A pending line in grams counts as 15 / 5 = 3 g(conc), so the usable stock falls to 67
        ' whatever the instance's language.
        AddLine("R2-D04", "R2", "H3", 15, 0, "克", "未調配")
        For Each sLang As String In {"tc", "sc", "en"}
            Assert.Equal(67.0, New clsPrescription(sLang, 0).GetCurrStkRef("H3", "L1"))
        Next
    End Sub

    <Fact>
    Public Sub StockAdjustment_SavesWithANewIdAndRevertsHerbs()
        ' The id is generated before saving and used for the header and both details; once saved,
        ' the next generated id differs.
        Dim sId As String = cls.generateStkAdjID()
        Dim dtAdj As DataTable = cls.GetStkAdj()
        Dim dtAdjDtl As DataTable = cls.GetStkAdjDtl()
        dtAdj.Rows.Add(sId, "L1", "退回")
        dtAdjDtl.Rows.Add(sId, "H1", 2.5)
        dtAdjDtl.Rows.Add(sId, "H2", 1)

        Assert.True(cls.SaveStkAdj("S1", "陳", "陈", "Chan", dtAdj, dtAdjDtl, New clsDB))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM stock_adjust_detail WHERE stkAdj_id = @p0", sId))
        Assert.NotEqual(sId, cls.generateStkAdjID())
        Dim dtRevert As New DataTable
        dtRevert.Columns.Add("herb_id")
        dtRevert.Columns.Add("dispense_qty")
        dtRevert.Rows.Add("H1", 2.5)
        ' RevertHerb adds the quantity back to stock: 10 + 2.5 = 12.5 for H1.
        Assert.True(cls.RevertHerb(dtRevert, New clsDB))
        Assert.Equal(12.5, Scalar("SELECT currentStk_herb_stk FROM current_stock WHERE herb_id = 'H1'"))
    End Sub
End Class
