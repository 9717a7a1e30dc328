Option Explicit On

Imports System.Drawing
Imports DLL_Prescription

''' <summary>
''' The prescription rows exist only in the in-memory views; the database supplies the herbs that
''' RefreshItemList reads.
''' </summary>
Public Class GridTests

    Private cls As New clsPrescription("tc", 0)
    Private dvList As DataView
    Private dvDtl As DataView

    ''' <summary>
    ''' Herbs H1 (g(conc), ratio 5, safe value 2) and H2 (grams, not dispensed, no safe value), and
    ''' C1-P01 of 3 days, 2 times, 1 pack with 9 g of H1 and 6 g of H2.
    ''' </summary>
    Public Sub New()
        Db.Reload()
        AddHerb("H1", "克(濃)", 5, 1, 2)
        AddHerb("H2", "克", 1, 0)
        dvList = cls.RefreshPresList("C1").DataView
        dvDtl = cls.RefreshPresDtl("C1").DataView
        AddPres(dvList.Table, "C1-P01", 3, 2, 1)
        AddDtl(dvDtl.Table, "C1-P01", "H1", 9, "克", 5)
        AddDtl(dvDtl.Table, "C1-P01", "H2", 6, "克", 1, 0)
    End Sub

    <Fact>
    Public Sub AddPresDetailColumns_LaysOutEachLanguageAndType()
        ' Each case is language, name mode, third flag, expected bound name column at index 2 and
        ' expected column count. Flag 1 gives 32 columns against 26, and either flag 1 or English
        ' turns the remark column into a combo box. An unknown language such as xx falls back to
        ' the tc name column, and only English chooses between lt and py names.
        For Each sCase As String() In New String()() {New String() {"tc", "lt", "1", "presDtl_name_tc", "32"}, New String() {"sc", "lt", "0", "presDtl_name_sc", "26"}, _
                                                       New String() {"en", "lt", "0", "presDtl_name_en_lt", "26"}, New String() {"en", "py", "1", "presDtl_name_en_py", "32"}, _
                                                       New String() {"xx", "lt", "0", "presDtl_name_tc", "26"}}
            Dim dg As New DataGridView
            Call New clsPrescription(sCase(0), 0).AddPresDetailColumns(dg, {"農本方"}, {"克"}, sCase(1), sCase(2), {"", "先煎"})

            ' Quantity stays at index 10 in every layout, the column ValidatePresContent moves the
            ' current cell to when a quantity is missing.
            Assert.Equal({sCase(3), "presDtl_qty", sCase(4)}, {dg.Columns(2).DataPropertyName, dg.Columns(10).DataPropertyName, CStr(dg.ColumnCount)})
            Assert.Equal(sCase(0) = "en" Or sCase(2) = "1", TypeOf dg.Columns("presDtl_remark") Is DataGridViewComboBoxColumn)
            ' The same eight brand, quantity, unit and remark columns carry the LightSalmon
            ' selection colour in every case; both sides are sorted so their order does not
            ' matter.
            Assert.Equal({"presDtl_brand_tc", "presDtl_brand_sc", "presDtl_brand_en", "presDtl_qty", "presDtl_unit_tc", "presDtl_unit_sc", "presDtl_unit_en", "presDtl_remark"}.OrderBy(Function(s) s), _
                         dg.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.DefaultCellStyle.SelectionForeColor = Color.LightSalmon).Select(Function(c) c.DataPropertyName).OrderBy(Function(s) s))
        Next
    End Sub

    <Fact>
    Public Sub ValidatePresContent_StopsAtTheFirstMissingValue()
        ' P02 is added with no herbs, so the first run fails on it before any other check.
        AddPres(dvList.Table, "C1-P02", 1, 1, 1)
        Using frm As New Form
            Dim cmb As New ComboBox, dg As New DataGridView With {.AutoGenerateColumns = False, .AllowUserToAddRows = False}, nudDay As New NumericUpDown, nudTime As New NumericUpDown
            frm.Controls.AddRange(New Control() {cmb, dg, nudDay, nudTime})
            cmb.Items.AddRange({"1", "2"})
            cls.AddPresDetailColumns(dg, {"農本方"}, {"克"}, "lt", "0")
            dg.DataSource = dvDtl.Table.DefaultView
            ' The form is shown because WinForms gives focus only to visible controls, and later
            ' steps assert which control is active.
            frm.Show()
            Dim sMsg As String = ""
            Dim iPresNo As Integer = -1

            ' iPresNo returns the zero-based row of the failing prescription, 1 for P02, while the
            ' message counts from 1.
            Assert.False(cls.ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt", iPresNo))
            Assert.Equal({"處方 2 內沒有藥物", "1"}, {sMsg, CStr(iPresNo)})

            ' Once P02 has a herb, H2's zero quantity in P01 is the first fault. The grid's
            ' current cell moves to row 1, column 10.
            AddDtl(dvDtl.Table, "C1-P02", "H1", 1, "克", 5)
            dvDtl.Table.Rows(1)("presDtl_qty") = 0
            Assert.False(cls.ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt"))
            Assert.Equal({"處方 1 的 H2甲 沒有輸入數量", "1", "10"}, {sMsg, CStr(dg.CurrentCell.RowIndex), CStr(dg.CurrentCell.ColumnIndex)})

            dvDtl.Table.Rows(1)("presDtl_qty") = 6
            dvList.Table.Rows(1)("pres_day") = 0
            ' An en instance gives the English message; the combo box switches to index 1 for P02
            ' and focus goes to the day control.
            Assert.False(New clsPrescription("en", 0).ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt"))
            Assert.Equal({"Invaild Day(s) value in prescription 2", "1", "True"}, {sMsg, CStr(cmb.SelectedIndex), CStr(frm.ActiveControl Is nudDay)})

            dvList.Table.Rows(1)("pres_day") = 1
            dvList.Table.Rows(1)("pres_time") = 0
            Assert.False(cls.ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt"))
            Assert.True(frm.ActiveControl Is nudTime)

            dvList.Table.Rows(1)("pres_time") = 1
            ' Focus is put on nudDay first, so the next assertion shows that a missing pack count
            ' moves focus to nudTime.
            nudDay.Focus()
            dvList.Table.Rows(1)("pres_pack") = 0
            Assert.False(cls.ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt"))
            Assert.Equal({"處方 2 沒有輸入服用包/碗數", "True"}, {sMsg, CStr(frm.ActiveControl Is nudTime)})

            dvList.Table.Rows(1)("pres_pack") = 1
            Assert.True(cls.ValidatePresContent(dvDtl, dvList, cmb, dg, nudDay, nudTime, sMsg, "lt"))
        End Using
    End Sub

    <Fact>
    Public Sub ChkBrand_OfPrescriptions_NeedsOneBrandWithinEach()
        AddPres(dvList.Table, "C1-P02", 1, 1, 1)
        ' P02's single H1 row has brand 其他 and P01's two rows share one brand, so every
        ' prescription passes. A second P02 row with the brand AddDtl gives makes P02 mixed, and
        ' the check fails.
        AddDtl(dvDtl.Table, "C1-P02", "H1", 1, "克", 5)("presDtl_brand_tc") = "其他"

        Assert.True(cls.chkBrand(dvList, dvDtl))
        AddDtl(dvDtl.Table, "C1-P02", "H2", 1, "克", 5)
        Assert.False(cls.chkBrand(dvList, dvDtl))
    End Sub

    <Fact>
    Public Sub ValidateHerbStatus_ShowsHerbsMissingFromTheItemList()
        Dim dtItem As DataTable = cls.RefreshItemList(0, 0, "S1").DataTable

        Assert.True(Answer(DialogResult.OK, Function() cls.ValidateHerbStatus(dvDtl.Table, dtItem, "lt")))
        ' With both herbs in the item list the check passes. The item table is a snapshot, so it
        ' is read again after the update for H2's deactivation to show, and then the check fails.
        Exec("UPDATE herb SET herb_active = 0 WHERE herb_id = 'H2'")
        dtItem = cls.RefreshItemList(0, 0, "S1").DataTable
        Assert.False(Answer(DialogResult.OK, Function() cls.ValidateHerbStatus(dvDtl.Table, dtItem, "lt")))
    End Sub

    <Fact>
    Public Sub CheckSafeLV_AsksAboutAQuantityOverTheSafeValue()
        Dim dtItem As DataTable = cls.RefreshItemList(0, 0, "S1").DataTable

        ' 9 g of H1 at ratio 5 is 1.8 g(conc), under the safe value 2, so no question is asked and
        ' even a No reply gives True. 11 g gives 2.2, over the safe value, so the result follows
        ' the reply.
        Assert.True(Answer(DialogResult.No, Function() cls.CheckSafeLV(dvList.Table, dvDtl.Table, dtItem)))
        dvDtl.Table.Rows(0)("presDtl_qty") = 11
        Assert.True(Answer(DialogResult.Yes, Function() cls.CheckSafeLV(dvList.Table, dvDtl.Table, dtItem)))
        Assert.False(Answer(DialogResult.No, Function() cls.CheckSafeLV(dvList.Table, dvDtl.Table, dtItem)))
        ' The sc and en instances draw the same line between 9 and 11.
        For Each sLang As String In {"sc", "en"}
            Dim clsLang As New clsPrescription(sLang, 0)
            dvDtl.Table.Rows(0)("presDtl_qty") = 9
            Assert.True(Answer(DialogResult.No, Function() clsLang.CheckSafeLV(dvList.Table, dvDtl.Table, dtItem)))
            dvDtl.Table.Rows(0)("presDtl_qty") = 11
            Assert.False(Answer(DialogResult.No, Function() clsLang.CheckSafeLV(dvList.Table, dvDtl.Table, dtItem)))
        Next
    End Sub

    <Fact>
    Public Sub ChkBrand_OfAnItem_FindsByAnyNameWithOrWithoutStar()
        ' The star put in front of H2's tc name does not stop the lookups by name below.
        Exec("UPDATE herb SET herb_name_tc = CONCAT('*', herb_name_tc) WHERE herb_id = 'H2'")
        AddStock("H1", "L1", 7)
        Dim dvItem As DataView = cls.RefreshItemList(0, 0, "S1").DataView
        Dim sItemNo As String = "", bDispense As Boolean, sUnit As String = "", dStk As Double = -1, dRatio As Double

        ' The outputs carry item id, dispense flag, unit, stock at L1 and ratio. H1's stock is the
        ' 7 added above; H2 has no stock row and reads 0, and it was added as not dispensed, so
        ' its flag is False.
        Assert.Equal("H1", cls.chkBrand(dvItem, "H1 py", "農本方 long", sItemNo, bDispense, sUnit, dStk, dRatio))
        Assert.Equal({"H1", "True", "克(濃)", "7", "5"}, {sItemNo, CStr(bDispense), sUnit, CStr(dStk), CStr(dRatio)})
        Assert.Equal("H2", cls.chkBrand(dvItem, "H2甲", "農本方 long", sItemNo, bDispense, sUnit, dStk, dRatio))
        Assert.Equal({"H2", "False", "克", "0", "1"}, {sItemNo, CStr(bDispense), sUnit, CStr(dStk), CStr(dRatio)})
        ' The flag is set True first to show that brand 其他 finds no item, returns an empty id and
        ' resets the flag to False.
        bDispense = True
        Assert.Equal("", cls.chkBrand(dvItem, "H1 py", "其他", sItemNo, bDispense, sUnit, dStk, dRatio))
        Assert.Equal({"", "False", "克"}, {sItemNo, CStr(bDispense), sUnit})
    End Sub

    <Fact>
    Public Sub UnitConversion_ConvertsBetweenGramsConcentratedGramsAndQianInEachLanguage()
        ' Each row gives one language's names for grams, g(conc) and qian.
        For Each sUnit As String() In New String()() {New String() {"tc", "克", "克(濃)", "錢"}, New String() {"sc", "克", "克(浓)", "钱"}, New String() {"en", "g", "g(Conc.)", "qian"}}
            Dim clsLang As New clsPrescription(sUnit(0), 0)
            ' At ratio 5 and 3 g to the qian: 9 g is 1.8 g(conc); 10 g is 3.3 qian after rounding
            ' to one place; 1.8 g(conc) is 9 g; 1.2 g(conc) is 6 g, so 2 qian; 2 qian is 6 g, so
            ' 1.2 g(conc). A unit outside the three, such as 丸, leaves 2.5 unchanged.
            Assert.Equal({1.8, 3.3, 9.0, 2.0, 1.2, 6.0, 2.5}, New Double() {clsLang.UnitConversion(9, 5, sUnit(1), sUnit(2)), clsLang.UnitConversion(10, 5, sUnit(1), sUnit(3)), _
                         clsLang.UnitConversion(1.8, 5, sUnit(2), sUnit(1)), clsLang.UnitConversion(1.2, 5, sUnit(2), sUnit(3)), _
                         clsLang.UnitConversion(2, 5, sUnit(3), sUnit(2)), clsLang.UnitConversion(2, 5, sUnit(3), sUnit(1)), clsLang.UnitConversion(2.5, 5, sUnit(1), "丸")})
        Next
    End Sub

    <Fact>
    Public Sub CalPresUsage_TotalsEachUnit()
        AddDtl(dvDtl.Table, "C1-P01", "H1", 2, "克(濃)", 5, 0)
        AddDtl(dvDtl.Table, "C1-P01", "H2", 2, "錢", 1, 0)
        AddDtl(dvDtl.Table, "C1-P01", "H2", 4, "丸", 1, 0)
        Dim txtNGram As New TextBox, txtGram As New TextBox, txtQian As New TextBox, txtCount As New TextBox

        ' The totals fit H1's 9 g, at ratio 5, being counted as 1.8 g(conc) beside the 2 g(conc)
        ' row, for 3.8. Only H2's 6 g stays in grams, qian holds the 2 qian row, and the count of
        ' 5 equals the number of detail rows.
        Assert.True(cls.CalPresUsage(dvDtl, txtNGram, txtGram, txtQian, txtCount))
        Assert.Equal({"3.8", "6.0", "2.0", "5"}, {txtNGram.Text, txtGram.Text, txtQian.Text, txtCount.Text})
    End Sub

    <Fact>
    Public Sub CheckPackValue_SetsMachinePacksPerDoseWhenTheMachineIsOn()
        ' With H2's row deleted only H1 is left, at 30 g(conc) a day over 2 times. That is 15 a
        ' dose, which at 5 per pack needs 3 packs, and the value is set only when the machine flag
        ' is True.
        dvDtl.Table.Rows(0)("presDtl_qty") = 30
        dvDtl.Table.Rows(0)("presDtl_unit_tc") = "克(濃)"
        dvDtl.Table.Rows(1).Delete()
        Dim nudPack As New NumericUpDown With {.Value = 1}

        cls.CheckPackValue(False, 5, "C1-P01", dvList, dvDtl, nudPack)
        Assert.Equal(1D, nudPack.Value)
        cls.CheckPackValue(True, 5, "C1-P01", dvList, dvDtl, nudPack)
        Assert.Equal(3D, nudPack.Value)
    End Sub

    <Fact>
    Public Sub UpdatePresList_SetsDispenseFlagsAndRefreshesNames()
        AddPres(dvList.Table, "C1-P02", 1, 1, 1)
        AddPres(dvList.Table, "C1-P03", 1, 1, 1)
        AddDtl(dvDtl.Table, "C1-P02", "H1", 1, "克", 5)("presDtl_name_tc") = "舊名"

        ' P01 holds H2, which is not dispensed, so its flag is 0; P02 with only H1 and the empty
        ' P03 are 1. The stale tc name on P02's row is replaced from the item list.
        cls.UpdatePresList(dvList, dvDtl, cls.RefreshItemList(0, 0, "S1").DataView)
        Assert.Equal({"0", "1", "1"}, Col(dvList.Table, "pres_dispense"))
        Assert.Equal("H1甲", dvDtl.Table.Rows(2)("presDtl_name_tc"))
        ' UpdatePresUse changes only the rows the filter lets through, so only P02's pres_use
        ' becomes 0.
        dvList.RowFilter = "pres_id = 'C1-P02'"
        cls.UpdatePresUse(False, dvList)
        Assert.Equal({"1", "0", "1"}, Col(dvList.Table, "pres_use"))
    End Sub
End Class
