Option Explicit On

Imports DLL_Prescription

Public Class ListTests

    Public Sub New()
        Db.Reload()
    End Sub

    <Fact>
    Public Sub ChoiceLists_PutFixedChoicesFirstThenWhatIsInUse()
        ' The two methods are inserted with their order numbers reversed, to show that the list
        ' follows presMethod_order.
        Exec("INSERT INTO pres_method (presMethod_id, presMethod_order, presMethod_name_tc, presMethod_name_sc, presMethod_name_en) VALUES" & _
             " (1, 2, '後下', '后下', 'Later'), (2, 1, '先煎', '先煎', 'First')")
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H2", "丸", 1, , , , "甲牌")
        AddHerb("H3", "片", 1, , , , "乙牌")
        Dim cls As New clsPrescription("en", 0)

        ' The list starts with an empty choice, then gives names in the instance's language by
        ' order: First (order 1), then Later.
        Assert.Equal({"", "First", "Later"}, cls.getPresPreparation(Nothing))
        Dim sUnit() As String = cls.RefreshColumnUnit(Nothing)
        ' The three fixed units come first, in English. Units used by herbs follow in no asserted
        ' order, so they are sorted before comparing.
        Assert.Equal({"g(Conc.)", "g", "qian"}, sUnit.Take(3).ToArray)
        Assert.Equal({"丸", "片"}, sUnit.Skip(3).OrderBy(Function(s) s).ToArray)
        Dim sBrand() As String = cls.RefreshColumnBrand(Nothing)
        ' Nong's leads the brand list, followed by the herbs' brands; RefreshItemBrand returns
        ' those brands alone.
        Assert.Equal("Nong's", sBrand(0))
        Assert.Equal({"乙牌", "甲牌"}, sBrand.Skip(1).OrderBy(Function(s) s).ToArray)
        Assert.Equal({"乙牌", "甲牌"}, Col(cls.RefreshItemBrand().DataTable, "herb_brand_tc").OrderBy(Function(s) s).ToArray)
    End Sub

    <Fact>
    Public Sub RefreshItemList_LeavesOutDisabledHerbsAndSorts()
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H3", "克(濃)", 5)
        ' H2 is added disabled, so the default call leaves it out.
        AddHerb("H2", "克(濃)", 5, , , 0)
        AddStock("H1", "L1", 10)
        AddStock("H1", "L2", 5)
        Exec("INSERT INTO cmp_item_freq (staff_id, herb_id, freq_count) VALUES ('S1', 'H3', 9), ('S1', 'H1', 2), ('S2', 'H1', 20)")
        Dim cls As New clsPrescription("tc", 0)

        Dim dtItem As DataTable = cls.RefreshItemList(0, 0, "S1").DataTable
        Assert.Equal({"H1", "H3"}, Col(dtItem, "herb_id"))
        ' Stock is summed over locations: 10 at L1 plus 5 at L2 gives 15.
        Assert.Equal("15", dtItem.Rows(0)("currentStk_herb_stk").ToString)
        ' With False the disabled H2 is included and the 1, 1 call returns ids in descending
        ' order. The 2, 1 call puts H3 before H1, matching S1's counts of 9 and 2.
        Assert.Equal({"H3", "H2", "H1"}, Col(cls.RefreshItemList(1, 1, "S1", False).DataTable, "herb_id"))
        Assert.Equal({"H3", "H1"}, Col(cls.RefreshItemList(2, 1, "S1").DataTable, "herb_id"))
    End Sub

    <Fact>
    Public Sub Combinations_ListHerbsOfAnItemAndItemsOfAHerbByType()
        AddHerb("H1", "克(濃)", 5)
        AddHerb("H2", "克(濃)", 5)
        Exec("INSERT INTO herb_combination (combo_herb_id, herb_id, combo_type) VALUES ('C1', 'H1', 1), ('C1', 'H2', 1), ('C2', 'H1', 0), ('C3', 'H1', 1)")
        Dim cls As New clsPrescription("tc", 0)

        ' Type 1 and type 0 combinations of H1 come back from separate calls chosen by the
        ' Boolean.
        Assert.Equal({"H1", "H2"}, Col(cls.GetComboDetail("C1").DataTable, "herb_id").OrderBy(Function(s) s).ToArray)
        Assert.Equal({"C1", "C3"}, Col(cls.GetItemCombo("H1", True).DataTable, "combo_herb_id").OrderBy(Function(s) s).ToArray)
        Assert.Equal({"C2"}, Col(cls.GetItemCombo("H1", False).DataTable, "combo_herb_id"))
    End Sub

    <Fact>
    Public Sub SettingsRulesAndListedHerbs_AreRead()
        Exec("INSERT INTO function_info (func_mechine, func_mechine_gram, func_mechine_pack, func_disp_unit) VALUES (1, 5, 8, 2)")
        Exec("INSERT INTO cmp_item_freq (staff_id, herb_id, freq_count) VALUES ('S1', 'H1', 3), ('S1', 'H2', 1), ('S2', 'H3', 1)")
        Exec("INSERT INTO herb_rule (allergy_id, allergy_name_tc) VALUES ('A1', '孕婦慎用'), ('A2', '孕婦禁用')")
        Exec("INSERT INTO herb_mix_rule (herb_id, mix_herb_id) VALUES ('H1', 'H2'), ('H1', 'H3')")
        Exec("INSERT INTO listed_herb (herb_id) VALUES ('H4'), ('H5')")
        Dim cls As New clsPrescription("tc", 0)

        ' The settings row comes back with its four columns in insert order.
        Assert.Equal({"1", "5", "8", "2"}, cls.RefreshFunction().DataTable.Rows(0).ItemArray.Select(Function(o) o.ToString).ToArray)
        ' Only S1's rows are returned; S2's H3 is left out.
        Assert.Equal({"H1", "H2"}, Col(cls.GetFreqItem("S1").DataTable, "herb_id").OrderBy(Function(s) s).ToArray)
        Assert.Equal({"A1", "A2"}, Col(cls.RefreshRuleInfo().DataTable, "allergy_id"))
        Assert.Equal({"H2", "H3"}, Col(cls.MixRuleInfo().DataTable, "mix_herb_id"))
        Assert.Equal({"H4", "H5"}, Col(cls.getListedCMPHerb().DataTable, "herb_id"))
    End Sub
End Class
