Option Explicit On

Imports DLL_Connection
Imports DLL_Prescription

''' <summary>
''' Does a consultation screen's part against the database that TCMA_DB names, with the rows of
''' example/sample.sql: prescribes two herbs for consultation CON001 of registration REG001, checks
''' stock, saves the prescription, splits it into dispenses, saves those and prints what was saved.
''' </summary>
Module Program

    Function Main() As Integer
        Dim cls As New clsPrescription("tc", 0)

        ' The first two rows of this table become the prescribed herbs below, so the database must
        ' hold at least two herbs.
        Dim dtItem As DataTable = cls.RefreshItemList(0, 0, "STAFF1").DataTable
        Console.WriteLine("Herbs: " & dtItem.Rows.Count & "; units: " & String.Join(" ", cls.RefreshColumnUnit(Nothing)) & "; brands: " & String.Join(" ", cls.RefreshColumnBrand(Nothing)))

        ' A second run replaces what the first one saved.
        cls.DeletePrescription("CON001", New clsDB)
        cls.DeleteDispense("CON001", New clsDB)
        ' The views are read after the deletes, so their tables supply the columns that the rows
        ' added below must match.
        Dim dvList As DataView = cls.RefreshPresList("CON001").DataView
        Dim dvDtl As DataView = cls.RefreshPresDtl("CON001").DataView
        ' The values are placed by position. Against frmConsultation_GetPresList's column order
        ' they are the id, pres_dispense 0, pres_use 1, 3 days, 2 times a day, 1 pack, the three
        ' pack units, the usage, an empty caution, an empty remark and disp_at_site 1.
        dvList.Table.Rows.Add("CON001-P01", 0, 1, 3, 2, 1, "包", "包", "pack", "飯後", "", "", 1)
        For iRow As Integer = 0 To 1
            Dim drItem As DataRow = dtItem.Rows(iRow)
            Dim drDtl As DataRow = dvDtl.Table.NewRow
            drDtl("pres_id") = "CON001-P01"
            ' herb_id is copied as is. Every other name maps from herb_ to presDtl_, for example
            ' herb_name_tc to presDtl_name_tc.
            For Each sName As String In {"herb_id", "name_tc", "name_sc", "name_en_lt", "name_en_py", "brand_tc", "brand_sc", "brand_en"}
                drDtl(If(sName = "herb_id", sName, "presDtl_" & sName)) = drItem(If(sName = "herb_id", sName, "herb_" & sName))
            Next
            drDtl("presDtl_combo") = "單"
            ' The first herb gets 9 and the second 6.
            drDtl("presDtl_qty") = 9 - iRow * 3
            drDtl("presDtl_unit_tc") = "克" : drDtl("presDtl_unit_sc") = "克" : drDtl("presDtl_unit_en") = "g"
            drDtl("presDtl_ratio") = drItem("herb_ratio")
            drDtl("presDtl_dispense") = drItem("herb_type")
            drDtl("presDtl_order") = iRow + 1
            dvDtl.Table.Rows.Add(drDtl)
        Next
        cls.UpdatePresList(dvList, dvDtl)

        Dim sShort As String = ""
        ' Stock is checked before anything is saved, so a shortage ends the run with exit code 1
        ' and leaves the database as the deletes left it.
        If Not cls.ValidateCurrentStock(dvList, dvDtl, sShort, dtItem, "LOC1", "lt", False, "REG001", False, False) Then
            Console.WriteLine("Not enough stock: " & sShort)
            Return 1
        End If
        If Not cls.Full_SavePrescription("CON001", "PAT001", "REG001", "STAFF1", "陳醫師", "陈医师", "Dr Chan", "CMP001", dvList, dvDtl, "STAFF1", Now, 0, New clsDB) Then
            Console.WriteLine("The prescription was not saved.")
            Return 1
        End If

        Dim dvDispList As DataView = cls.GetDispList("CON001").DataView
        Dim dvDispDtl As DataView = cls.GetDispDetail("CON001").DataView
        ' AndAlso runs Full_SaveDispense only when SeparateToDisp returns True.
        If Not (cls.SeparateToDisp(dvList, dvDtl, dvDispList, dvDispDtl, "0", False, 8, 5, "CON001", "REG001", "PAT001", dtItem) AndAlso _
                cls.Full_SaveDispense("CON001", "PAT001", "REG001", "陳醫師", "CMP001", dvDispList, dvDispDtl, "STAFF1", Now, 0, New clsDB)) Then
            Console.WriteLine("The dispenses were not saved.")
            Return 1
        End If

        ' The rows are read back from the database, so the output shows what was stored and not
        ' what the views hold.
        For Each dr As DataRow In cls.RefreshPresList("CON001").DataTable.Rows
            Console.WriteLine("Prescription " & dr("pres_id") & ": " & dr("pres_day") & " day(s), " & dr("pres_time") & " time(s) a day, " & dr("pres_pack") & " " & dr("pres_pack_unit_en"))
        Next
        For Each dr As DataRow In cls.RefreshPresDtl("CON001").DataTable.Rows
            Console.WriteLine("  " & dr("herb_id") & " " & dr("presDtl_name_tc") & " " & dr("presDtl_qty") & " " & dr("presDtl_unit_tc") & " a day")
        Next
        For Each dr As DataRow In cls.GetDispList("CON001").DataTable.Rows
            Console.WriteLine("Dispense " & dr("dispense_id") & " no. " & dr("dispense_no") & ": " & dr("dispense_total_pack") & " pack(s)")
        Next
        For Each dr As DataRow In cls.GetDispDetail("CON001").DataTable.Rows
            Console.WriteLine("  " & dr("herb_id") & " " & dr("dispenseDtl_name_tc") & " " & dr("dispenseDtl_pres_qty") & " " & dr("dispenseDtl_unit_tc") & " " & dr("dispenseDtl_status_en"))
        Next
        Return 0
    End Function
End Module
