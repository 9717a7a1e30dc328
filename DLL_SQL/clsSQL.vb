Option Explicit On

''' <summary>
''' Builds the statements of the consultation screen as MySqlCommands whose values are
''' parameters; clsDB runs them.
''' </summary>
Public Class clsSQL

    ''' <summary>
    ''' The column lists serve both the SELECTs and cmdInsert. cmdInsert splits them on commas and
    ''' trims each name, so each name is also the name of its @ parameter and the name of the
    ''' DataRow column it is read from.
    ''' </summary>
    Private Const PRES_COLUMNS As String = "pres_id, pres_dispense, pres_use, pres_day, pres_time, pres_pack, pres_pack_unit_tc, pres_pack_unit_sc, pres_pack_unit_en, pres_usage, pres_caution, pres_remark"
    Private Const PRES_DTL_COLUMNS As String = "pres_id, herb_id, presDtl_name_tc, presDtl_name_sc, presDtl_name_en_lt, presDtl_name_en_py, presDtl_brand_tc, presDtl_brand_sc, presDtl_brand_en, presDtl_combo, presDtl_qty, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en, presDtl_ratio, presDtl_weight, presDtl_disp_cost, presDtl_exp_day_cost, presDtl_remark, presDtl_order, presDtl_dispense, presDtl_exp_max_unit, presDtl_exp_unit_cost, presDtl_exp_cost"
    Private Const DISP_COLUMNS As String = "dispense_id, dispense_no, pres_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en, dispense_total_pack, dispense_use, dispense_no_of_day, dispense_no_of_time, dispense_no_of_pack, dispense_pack_unit_tc, dispense_pack_unit_sc, dispense_pack_unit_en, dispense_usage, dispense_caution, dispense_remark"
    Private Const DISP_DTL_COLUMNS As String = "dispense_id, dispense_no, herb_id, dispenseDtl_name_tc, dispenseDtl_name_sc, dispenseDtl_name_en_lt, dispenseDtl_name_en_py, dispenseDtl_brand_tc, dispenseDtl_brand_sc, dispenseDtl_brand_en, dispenseDtl_combo, dispenseDtl_pres_qty, dispenseDtl_dispense_qty, dispenseDtl_unit_tc, dispenseDtl_unit_sc, dispenseDtl_unit_en, dispenseDtl_status_tc, dispenseDtl_status_sc, dispenseDtl_status_en, dispenseDtl_remark"
    Private Const STK_ADJ_COLUMNS As String = "stkAdj_id, location_id, stkAdj_remark"
    Private Const STK_ADJ_DTL_COLUMNS As String = "stkAdj_id, herb_id, stkAdjDtl_qty"
    ''' <summary>
    ''' These columns carry the alias h, so they work only in queries that alias the herb table as
    ''' h.
    ''' </summary>
    Private Const HERB_NAME_COLUMNS As String = "h.herb_name_tc, h.herb_name_sc, h.herb_name_en_lt, h.herb_name_en_py"

    ''' <summary>
    ''' A command for psSQL with pNameValues as name, value pairs of parameters.
    ''' </summary>
    Private Function cmdSQL(ByVal psSQL As String, ByVal ParamArray pNameValues() As Object) As MySqlCommand
        ' Parameter names here carry their own @, unlike in cmdInsert. The array must have an even
        ' length: a trailing name with no value makes the read of the element after it go out of
        ' range.
        Dim cmd As New MySqlCommand(psSQL)
        For iLoop As Integer = 0 To pNameValues.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(pNameValues(iLoop)), pNameValues(iLoop + 1))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' INSERT INTO psTable of the name, value pairs in pNameValues, then the columns psRowColumns
    ''' taken from pdrRow, then psSQLColumn set to the SQL expression psSQLValue when given.
    ''' </summary>
    Private Function cmdInsert(ByVal psTable As String, ByVal pdrRow As DataRow, ByVal psRowColumns As String, ByVal pNameValues() As Object, _
                               Optional ByVal psSQLColumn As String = "", Optional ByVal psSQLValue As String = "") As MySqlCommand
        Dim cmd As New MySqlCommand
        Dim lstColumns As New List(Of String)
        ' The named values come first, and each name is used as given for the column and with @
        ' added for the parameter. For example, {"consult_id", "C1"} with row columns "pres_id,
        ' pres_day" gives INSERT INTO t (consult_id, pres_id, pres_day) VALUES (@consult_id,
        ' @pres_id, @pres_day).
        For iLoop As Integer = 0 To pNameValues.Length - 1 Step 2
            lstColumns.Add(CStr(pNameValues(iLoop)))
            cmd.Parameters.AddWithValue("@" & CStr(pNameValues(iLoop)), pNameValues(iLoop + 1))
        Next
        ' Every listed column must exist in the row's table, or the lookup throws. A name must not
        ' appear in both lists, because it would become two columns and two parameters.
        For Each sColumn As String In psRowColumns.Split(","c)
            lstColumns.Add(sColumn.Trim)
            cmd.Parameters.AddWithValue("@" & sColumn.Trim, pdrRow(sColumn.Trim))
        Next
        ' psSQLValue is placed in the statement as raw SQL, so it can refer to the parameters
        ' added above. That is how the dispense detail insert builds its location subquery.
        cmd.CommandText = "INSERT INTO " & psTable & " (" & String.Join(", ", lstColumns) & If(psSQLColumn = "", "", ", " & psSQLColumn) & _
                          ") VALUES (@" & String.Join(", @", lstColumns) & If(psSQLColumn = "", "", ", " & psSQLValue) & ")"
        Return cmd
    End Function

    ''' <summary>
    ''' The row's value where it has one, else the default.
    ''' </summary>
    Private Function oRowOr(ByVal pValue As Object, ByVal pDefault As Object) As Object
        ' DBNull.ToString returns "", so both DBNull and "" take the default. For example, a
        ' DBNull disp_at_site with iDispAtSite True stores True. A Nothing pValue would throw on
        ' ToString.
        Return If(pValue.ToString = "", pDefault, pValue)
    End Function

    Public Function frmConsultation_GetPresList(ByVal sConsultNo As String, ByVal iGetRedisp As Integer) As MySqlCommand
        ' disp_at_site comes after PRES_COLUMNS, so the list rows carry it for
        ' frmConsultation_InsertPrescription to read back.
        Return cmdSQL("SELECT " & PRES_COLUMNS & ", disp_at_site FROM prescription WHERE consult_id = @consult_id AND pres_from_redispense = @redisp ORDER BY pres_id", _
                      "@consult_id", sConsultNo, "@redisp", iGetRedisp)
    End Function

    ''' <summary>
    ''' currentStk_herb_stk is the herb's stock, in the herb's unit, at the registration's location.
    ''' </summary>
    Public Function frmConsultation_GetPresDetail(ByVal sConsultNo As String, ByVal isChinaVer As Boolean) As MySqlCommand
        ' The Replace turns "pres_id, herb_id, ..." into "d.pres_id, d.herb_id, ...". The first
        ' column gets its d. from the literal before the list. usable_stk is always NULL here,
        ' which leaves a column for the caller to fill.
        Return cmdSQL("SELECT d." & PRES_DTL_COLUMNS.Replace(", ", ", d.") & ", CAST(NULL AS DOUBLE) AS usable_stk, IFNULL(cs.currentStk_herb_stk, 0) AS currentStk_herb_stk," & _
                      " h.herb_min_stk AS minstk, h.allergy_id, h.herb_safe_val AS safestk, h.herb_pres_unit_tc, h.herb_pres_unit_sc, h.herb_pres_unit_en" & _
                      " FROM prescription_detail d LEFT JOIN herb h ON h.herb_id = d.herb_id" & _
                      " LEFT JOIN registration r ON r.reg_id = d.reg_id" & _
                      " LEFT JOIN current_stock cs ON cs.herb_id = d.herb_id AND cs.location_id = r.location_id" & _
                      " WHERE d.consult_id = @consult_id ORDER BY d.presDtl_order", "@consult_id", sConsultNo)
    End Function

    Public Function frmConsultation_GetPresDtlExpCount(ByVal sConsultNo As String) As MySqlCommand
        ' Counts the consultation's detail lines that carry a positive presDtl_exp_cost, so a
        ' result of 0 means none do.
        Return cmdSQL("SELECT COUNT(*) FROM prescription_detail WHERE consult_id = @consult_id AND presDtl_exp_cost > 0", "@consult_id", sConsultNo)
    End Function

    Public Function PresPreparation() As MySqlCommand
        ' The preparation methods come in presMethod_order order.
        Return cmdSQL("SELECT presMethod_id, presMethod_order, presMethod_name_tc, presMethod_name_sc, presMethod_name_en FROM pres_method ORDER BY presMethod_order")
    End Function

    ''' <summary>
    ''' disp_at_site is the row's value where it has one, else iDispAtSite.
    ''' </summary>
    Public Function frmConsultation_InsertPrescription(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, _
                                                       ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                                       ByVal psCMPCode As String, ByVal pdvPresList As DataView, ByVal iRow As Integer, _
                                                       ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByVal psStaffName As String, _
                                                       ByVal iDispAtSite As Boolean, ByVal iFromReDispense As Boolean) As MySqlCommand
        ' iRow indexes the view, so it follows the view's sort and filter. .Row gives the table
        ' row underneath it.
        Dim drRow As DataRow = pdvPresList(iRow).Row
        ' The row must hold disp_at_site, which the list from frmConsultation_GetPresList selects.
        ' Only PRES_COLUMNS are read from the row, and the staff, consultation and audit values
        ' come from the arguments.
        Return cmdInsert("prescription", drRow, PRES_COLUMNS, New Object() {"consult_id", psConsultNo, "pat_id", psPatNo, "reg_id", psRegNo, _
                         "staff_name_tc", psStaffName_tc, "staff_name_sc", psStaffName_sc, "staff_name_en", psStaffName_en, "pres_staff_name", psStaffName, _
                         "cmp_code", psCMPCode, "disp_at_site", oRowOr(drRow("disp_at_site"), iDispAtSite), "pres_from_redispense", iFromReDispense, _
                         "create_by", psCreateBy, "create_dt", pdtCreateDt})
    End Function

    Public Function frmConsultation_InsertPrescriptionDetail(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, _
                                                             ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvPresDetail As DataView, _
                                                             ByVal iRow As Integer, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As MySqlCommand
        ' Only PRES_DTL_COLUMNS are read from the row, so extra columns of the detail view, such
        ' as usable_stk, minstk and safestk, are never inserted.
        Return cmdInsert("prescription_detail", pdvPresDetail(iRow).Row, PRES_DTL_COLUMNS, New Object() {"consult_id", psConsultNo, "pat_id", psPatNo, _
                         "reg_id", psRegNo, "staff_name", psStaffName, "cmp_code", psCMPCode, "create_by", psCreateBy, "create_dt", pdtCreateDt})
    End Function

    Public Function frmConsultation_DeletePrescription(ByVal sConsultNo As String) As MySqlCommand
        ' Removes every prescription of the consultation, with no condition on
        ' pres_from_redispense.
        Return cmdSQL("DELETE FROM prescription WHERE consult_id = @consult_id", "@consult_id", sConsultNo)
    End Function

    Public Function frmConsultation_DeletePrescriptionDetail(ByVal sConsultNo As String) As MySqlCommand
        ' Removes every detail line of the consultation, across all of its prescriptions.
        Return cmdSQL("DELETE FROM prescription_detail WHERE consult_id = @consult_id", "@consult_id", sConsultNo)
    End Function

    Public Function frmConsultation_GetCMPItemFreq(ByVal psStaffNo As String) As MySqlCommand
        Return cmdSQL("SELECT herb_id, freq_count FROM cmp_item_freq WHERE staff_id = @staff_id", "@staff_id", psStaffNo)
    End Function

    Public Function frmConsultation_InsertCMPItemFreq(ByVal psStaffNo As String, ByVal psHerbID As String) As MySqlCommand
        ' Starts a staff and herb pair at a count of 1. It adds a new row whatever pairs already
        ' exist.
        Return cmdSQL("INSERT INTO cmp_item_freq (staff_id, herb_id, freq_count) VALUES (@staff_id, @herb_id, 1)", "@staff_id", psStaffNo, "@herb_id", psHerbID)
    End Function

    Public Function frmConsultation_UpdateCMPItemFreq(ByVal psStaffNo As String, ByVal psHerbID As String) As MySqlCommand
        ' Adds 1 to the pair's count. When no such pair exists, no row matches and nothing
        ' changes.
        Return cmdSQL("UPDATE cmp_item_freq SET freq_count = freq_count + 1 WHERE staff_id = @staff_id AND herb_id = @herb_id", "@staff_id", psStaffNo, "@herb_id", psHerbID)
    End Function

    ''' <summary>
    ''' iOrder 0 sorts by herb_id, 1 by name, 2 by the staff's frequency; iSequence 0 is ascending
    ''' and 1 descending. currentStk_herb_stk is summed over locations.
    ''' </summary>
    Public Function frmConcultation_RefreshItemDetail(ByVal iOrder As Integer, ByVal iSequence As Integer, ByVal sStaffNo As String, ByVal bActivateOnly As Boolean) As MySqlCommand
        ' The LEFT JOINs keep herbs that have no stock or no frequency row. Such a herb gets a
        ' NULL sum, and MySQL sorts NULLs first in ascending order.
        Return cmdSQL("SELECT h.herb_id, " & HERB_NAME_COLUMNS & ", h.herb_brand_tc, h.herb_brand_sc, h.herb_brand_en, h.herb_brand_long, h.herb_type," & _
                      " h.herb_pres_unit_tc, h.herb_pres_unit_sc, h.herb_pres_unit_en, h.herb_ratio, h.herb_safe_val, SUM(cs.currentStk_herb_stk) AS currentStk_herb_stk" & _
                      " FROM herb h LEFT JOIN current_stock cs ON cs.herb_id = h.herb_id" & _
                      " LEFT JOIN cmp_item_freq f ON f.herb_id = h.herb_id AND f.staff_id = @staff_id" & _
                      " WHERE h.herb_active = 1 OR @activate_only = 0 GROUP BY h.herb_id" & _
                      " ORDER BY " & Choose(iOrder + 1, "h.herb_id", "h.herb_name_tc", "MAX(f.freq_count)") & If(iSequence = 1, " DESC", " ASC"), _
                      "@staff_id", sStaffNo, "@activate_only", bActivateOnly)
    End Function

    ''' <summary>
    ''' The units in use other than the three that RefreshColumnUnit puts first.
    ''' </summary>
    Public Function frmConcultation_GetItemUnit() As MySqlCommand
        ' The three unit names are sent as parameters, so the non-ASCII text reaches MySQL as
        ' values and not as SQL text.
        Return cmdSQL("SELECT DISTINCT herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en FROM herb WHERE herb_pres_unit_tc NOT IN (@conc_gram, @gram, @qian)", _
                      "@conc_gram", "克(濃)", "@gram", "克", "@qian", "錢")
    End Function

    ''' <summary>
    ''' The brands in use other than the one that RefreshColumnBrand puts first.
    ''' </summary>
    Public Function frmConcultation_GetItemBrand() As MySqlCommand
        ' One row comes back for each distinct tc, sc and en triple whose tc brand is not the
        ' excluded one.
        Return cmdSQL("SELECT DISTINCT herb_brand_tc, herb_brand_sc, herb_brand_en FROM herb WHERE herb_brand_tc <> @brand", "@brand", "農本方")
    End Function

    Public Function frmConcultation_GetFunctionInfo() As MySqlCommand
        Return cmdSQL("SELECT func_mechine, func_mechine_gram, func_mechine_pack, func_disp_unit FROM function_info")
    End Function

    ''' <summary>
    ''' The herbs of the combination item sItemNo.
    ''' </summary>
    Public Function frmConsultation_GetComboDetail(ByVal sItemNo As String) As MySqlCommand
        ' The inner JOIN drops any combination row whose herb_id has no herb. Each returned row is
        ' one member herb with its names.
        Return cmdSQL("SELECT c.combo_herb_id, h.herb_id, " & HERB_NAME_COLUMNS & " FROM herb_combination c JOIN herb h ON h.herb_id = c.herb_id WHERE c.combo_herb_id = @item_id", _
                      "@item_id", sItemNo)
    End Function

    ''' <summary>
    ''' The combinations of type bType that hold the item sItemNo.
    ''' </summary>
    Public Function frmConsultation_GetItemCombo(ByVal sItemNo As String, ByVal bType As Boolean) As MySqlCommand
        ' This is the reverse of frmConsultation_GetComboDetail: it starts from a member herb and
        ' finds the combinations it belongs to, limited to one combo_type.
        Return cmdSQL("SELECT combo_herb_id, herb_id, combo_type FROM herb_combination WHERE herb_id = @item_id AND combo_type = @combo_type", _
                      "@item_id", sItemNo, "@combo_type", bType)
    End Function

    Public Function GetDispList(ByVal sConsultNo As String) As MySqlCommand
        ' The consultation, registration, patient, status and site columns come before
        ' DISP_COLUMNS, so frmConsultation_InsertDispenseList can read regStatus_id and
        ' disp_at_site from these rows.
        Return cmdSQL("SELECT consult_id, reg_id, pat_id, regStatus_id, disp_at_site, " & DISP_COLUMNS & " FROM dispense WHERE consult_id = @consult_id ORDER BY dispense_id, dispense_no", _
                      "@consult_id", sConsultNo)
    End Function

    Public Function GetDispDetail(ByVal sConsultNo As String) As MySqlCommand
        ' Detail rows have no consult_id of their own, so they are reached through their dispense,
        ' joined on both dispense_id and dispense_no.
        Return cmdSQL("SELECT dd." & DISP_DTL_COLUMNS.Replace(", ", ", dd.") & " FROM dispense_detail dd JOIN dispense d ON d.dispense_id = dd.dispense_id AND d.dispense_no = dd.dispense_no" & _
                      " WHERE d.consult_id = @consult_id ORDER BY dd.dispense_id, dd.dispense_no", "@consult_id", sConsultNo)
    End Function

    ''' <summary>
    ''' regStatus_id is status where it isn't "", else the row's; disp_at_site is the row's value
    ''' where it has one, else iDispAtSite.
    ''' </summary>
    Public Function frmConsultation_InsertDispenseList(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, _
                                                       ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvDispList As DataView, _
                                                       ByVal iRow As Integer, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, _
                                                       ByVal iDispAtSite As Boolean, ByVal status As String) As MySqlCommand
        ' iRow indexes the view, so it follows the view's sort and filter.
        Dim drRow As DataRow = pdvDispList(iRow).Row
        ' A non-empty status overrides the row. For example, status "" stores the row's
        ' regStatus_id, while "3" stores "3". A Nothing status would throw inside oRowOr.
        Return cmdInsert("dispense", drRow, DISP_COLUMNS, New Object() {"consult_id", psConsultNo, "pat_id", psPatNo, "reg_id", psRegNo, _
                         "regStatus_id", oRowOr(status, drRow("regStatus_id")), "disp_at_site", oRowOr(drRow("disp_at_site"), iDispAtSite), _
                         "staff_name", psStaffName, "cmp_code", psCMPCode, "create_by", psCreateBy, "create_dt", pdtCreateDt})
    End Function

    ''' <summary>
    ''' location_id is the location of the dispense's registration.
    ''' </summary>
    Public Function frmConsultation_InsertDispenseDetail(ByVal psConsultNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, _
                                                         ByVal pdvDispDetail As DataView, ByVal iRow As Integer, _
                                                         ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As MySqlCommand
        ' DISP_DTL_COLUMNS supplies @dispense_id and @dispense_no from the row, and the subquery
        ' uses them to pick this detail's dispense. When no dispense or registration matches,
        ' location_id is stored as NULL.
        Return cmdInsert("dispense_detail", pdvDispDetail(iRow).Row, DISP_DTL_COLUMNS, New Object() {"staff_name", psStaffName, _
                         "cmp_code", psCMPCode, "create_by", psCreateBy, "create_dt", pdtCreateDt}, "location_id", _
                         "(SELECT r.location_id FROM dispense d JOIN registration r ON r.reg_id = d.reg_id WHERE d.dispense_id = @dispense_id AND d.dispense_no = @dispense_no)")
    End Function

    Public Function frmConsultation_DeleteDispenseDtl(ByVal psDispenseID As String, ByVal psDispenseNo As String, ByVal psHerbID As String) As MySqlCommand
        ' All three keys must match, so only one herb line of one dispense is removed.
        Return cmdSQL("DELETE FROM dispense_detail WHERE dispense_id = @dispense_id AND dispense_no = @dispense_no AND herb_id = @herb_id", _
                      "@dispense_id", psDispenseID, "@dispense_no", psDispenseNo, "@herb_id", psHerbID)
    End Function

    Public Function frmConsultation_DeleteDispenseList(ByVal psDispenseID As String, ByVal psDispenseNo As String) As MySqlCommand
        ' Only the dispense header is removed. Its detail lines need
        ' frmConsultation_DeleteDispenseDtl.
        Return cmdSQL("DELETE FROM dispense WHERE dispense_id = @dispense_id AND dispense_no = @dispense_no", "@dispense_id", psDispenseID, "@dispense_no", psDispenseNo)
    End Function

    Public Function frmConsultation_GetDispenseStatus(ByVal psConsultId As String) As MySqlCommand
        ' The statuses come in the same order as the rows of GetDispList, one per dispense.
        Return cmdSQL("SELECT regStatus_id FROM dispense WHERE consult_id = @consult_id ORDER BY dispense_id, dispense_no", "@consult_id", psConsultId)
    End Function

    Public Function frmConsultation_GetStkAdj() As MySqlCommand
        ' LIMIT 0 returns no rows but still gives the columns, so the caller gets an empty table
        ' shaped for a stock adjustment header.
        Return cmdSQL("SELECT " & STK_ADJ_COLUMNS & " FROM stock_adjust LIMIT 0")
    End Function

    Public Function frmConsultation_GetStkAdjDtl() As MySqlCommand
        ' Like frmConsultation_GetStkAdj, this returns an empty table that has the detail columns
        ' to fill.
        Return cmdSQL("SELECT " & STK_ADJ_DTL_COLUMNS & " FROM stock_adjust_detail LIMIT 0")
    End Function

    ''' <summary>
    ''' The header from the first row of pdtStkAdj.
    ''' </summary>
    Public Function frmConsultation_InsertStkAdj(ByVal psStaff_id As String, ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                                 ByVal pdtStkAdj As DataTable) As MySqlCommand
        ' The table must hold at least one row, or Rows(0) throws. create_dt is taken when the
        ' command is built, not when it runs.
        Return cmdInsert("stock_adjust", pdtStkAdj.Rows(0), STK_ADJ_COLUMNS, New Object() {"staff_id", psStaff_id, "staff_name_tc", psStaffName_tc, _
                         "staff_name_sc", psStaffName_sc, "staff_name_en", psStaffName_en, "create_dt", Now})
    End Function

    Public Function frmConsultation_InsertStkAdjDtl(ByVal psStaffName_tc As String, ByVal pdrStkAdjDtl As DataRow) As MySqlCommand
        ' Only the three detail columns and create_by are written, with create_by set to the
        ' staff's tc name.
        Return cmdInsert("stock_adjust_detail", pdrStkAdjDtl, STK_ADJ_DTL_COLUMNS, New Object() {"create_by", psStaffName_tc})
    End Function

    Public Function frmConsultation_recoverHerbStk(ByVal psHerbID As String, ByVal pdQty As Double) As MySqlCommand
        ' The update has no location condition, so it changes the herb's row at every location. A
        ' negative pdQty lowers the stock.
        Return cmdSQL("UPDATE current_stock SET currentStk_herb_stk = currentStk_herb_stk + @qty WHERE herb_id = @herb_id", "@qty", pdQty, "@herb_id", psHerbID)
    End Function

    Public Function GetPresReason(ByVal psConsultNo As String) As MySqlCommand
        Return cmdSQL("SELECT presReason_id, presReason_desc FROM pres_reason WHERE consult_id = @consult_id ORDER BY presReason_id", "@consult_id", psConsultNo)
    End Function

    ''' <summary>
    ''' One statement that records every row of the view for the consultation; run again, it leaves
    ''' the same rows.
    ''' </summary>
    Public Function SavePresResson(ByVal psConsultNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, _
                                   ByVal pdvGetPresReason As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As MySqlCommand
        ' The shared values are added once, and each row's value group reuses them. The command
        ' text is filled in after the loop.
        Dim cmd As MySqlCommand = cmdSQL("", "@consult_id", psConsultNo, "@staff_name", psStaffName, "@cmp_code", psCMPCode, "@create_by", psCreateBy, "@create_dt", pdtCreateDt)
        Dim lstValues As New List(Of String)
        For iRow As Integer = 0 To pdvGetPresReason.Count - 1
            ' Each row gets numbered parameters. For example, two rows give (@consult_id, @id0,
            ' @desc0, ...), (@consult_id, @id1, @desc1, ...).
            lstValues.Add("(@consult_id, @id" & iRow & ", @desc" & iRow & ", @staff_name, @cmp_code, @create_by, @create_dt)")
            cmd.Parameters.AddWithValue("@id" & iRow, pdvGetPresReason(iRow)("presReason_id"))
            cmd.Parameters.AddWithValue("@desc" & iRow, pdvGetPresReason(iRow)("presReason_desc"))
        Next
        ' When a row's key already exists, only presReason_desc is replaced, so the other columns
        ' keep the values from the first insert.
        cmd.CommandText = "INSERT INTO pres_reason (consult_id, presReason_id, presReason_desc, staff_name, cmp_code, create_by, create_dt) VALUES " & _
                          String.Join(", ", lstValues) & " ON DUPLICATE KEY UPDATE presReason_desc = VALUES(presReason_desc)"
        Return cmd
    End Function

    ''' <summary>
    ''' The herb rules that herb.allergy_id refers to.
    ''' </summary>
    Public Function RefreshRuleInfo() As MySqlCommand
        ' The rows come in allergy_id order, one per rule with its tc, sc and en names.
        Return cmdSQL("SELECT allergy_id, allergy_name_tc, allergy_name_sc, allergy_name_en FROM herb_rule ORDER BY allergy_id")
    End Function

    ''' <summary>
    ''' The pairs of herbs not to be mixed.
    ''' </summary>
    Public Function MixRuleInfo() As MySqlCommand
        ' Each row pairs herb_id with one herb it must not be mixed with, in herb_id order.
        Return cmdSQL("SELECT herb_id, mix_herb_id FROM herb_mix_rule ORDER BY herb_id, mix_herb_id")
    End Function

    Public Function getListedCMPHerb() As MySqlCommand
        ' The listed herb ids come in herb_id order.
        Return cmdSQL("SELECT herb_id FROM listed_herb ORDER BY herb_id")
    End Function
End Class
