' Supports a prescription and dispensing screen. It lays out the prescription detail grid and
' loads lookup lists. It validates prescriptions against herb status, content, brand, the
' herb_safe_val limit and stock. It converts between gram, qian and concentrated gram, and writes
' prescriptions, dispense records and stock adjustments through a clsDB the caller passes in. Data
' starts in prescription list and detail DataViews owned by the callers, which several methods
' refilter or edit in place, then goes through SeparateToDisp into dispense list and detail views
' and out through the Save and Full_Save methods. The constructor's language code chooses column
' suffixes, unit names and messages throughout, and many read methods store their result in the
' shared db field, so each such read replaces what the field held.
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports DLL_Others
Imports DLL_Error_Log
Imports DLL_Connection
Imports DLL_SQL


Public Class clsPrescription

    Protected GV As New DLL_Others.clsOther
    Protected EL As New DLL_Error_Log.clsErrorLog

    'Private SharedVariable
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Shared result holder. Many Refresh and Get methods assign a new clsDB here and return that
    ''' same object. GetDispList and GetDispDetail instead call setClsDB on this object with its own
    ''' Connection and return it, so they act on whichever object the last read left here.
    ''' </summary>
    Private db As New DLL_Connection.clsDB
    ''' <summary>
    ''' Selection text color that the loop at the end of AddPresDetailColumns gives to the brand,
    ''' unit, quantity and remark columns.
    ''' </summary>
    Private cSelectForeColor As Color = Color.LightSalmon
    ''' <summary>
    ''' Language code (tc, sc or en) set by the constructor. Select Case blocks treat any other
    ''' value like tc. Code that builds column names such as "presDtl_unit_" &amp; msLang uses the
    ''' raw value, so it must match a real column suffix.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = "0"

    ''' <summary>
    ''' Stores the language code and the guard value; no other member changes msLang, so the
    ''' language chosen here holds for the object's whole life.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = CStr(piGuard)
    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a quoted SQL string literal by doubling backslashes and then
    ''' single quotes, so a'b\c becomes a''b\\c. Nothing becomes an empty string, which makes the
    ''' literal ''.
    ''' </summary>
    Private Function sEscapeSQL(ByVal psValue As String) As String
        If psValue Is Nothing Then
            Return ""
        End If
        Return psValue.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the prescription detail grid columns for the current language. Each branch adds the
    ''' same data properties, with the display-language name, brand and unit columns first in their
    ''' group; psBrand, psUnit and psPresPreparation go to the brand, unit and remark column calls
    ''' respectively. psType is read with CDbl, so it must be numeric text: 0 gives a plain remark
    ''' column, 1 adds the expensive-item columns, and any other number gets the preparation list
    ''' without them. There is no Try, so a failure reaches the caller.
    ''' </summary>
    Public Sub AddPresDetailColumns(ByVal pdgPress_Detail As DataGridView, ByVal psBrand() As String, ByVal psUnit() As String, ByVal psItemEngName As String, Optional psType As String = "0", Optional ByVal psPresPreparation() As String = Nothing)
        Select Case msLang
            Case "tc"
                ' The first data properties are pres_id, herb_id, four name columns, three brand
                ' columns, presDtl_combo and then presDtl_qty in every branch. On a grid that
                ' starts empty, the quantity column therefore lands at index 10, which
                ' ValidatePresContent relies on when it moves the current cell.
                GV.addColumn(pdgPress_Detail, "", "pres_id", 0)
                GV.addColumn(pdgPress_Detail, "編號", "herb_id", 0) 'hidden column for item_id, require by datatable for packing
                GV.addColumn(pdgPress_Detail, "名稱", "presDtl_name_tc", 140, 0, True, True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_sc", 0, 0, , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_lt", 0, 0, , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_py", 0, 0, , True)
                GV.addColumn(pdgPress_Detail, "品牌", "presDtl_brand_tc", 90, 3, True, , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_sc", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_en", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "類", "presDtl_combo", 30, , True, True)
                GV.addColumn(pdgPress_Detail, "用量", "presDtl_qty", 55, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)

                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_tc", 50, 3, True, , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_sc", 0, 3, , , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_en", 0, 3, , , , , , psUnit)

                GV.addColumn(pdgPress_Detail, "倍", "presDtl_ratio", 55, , True, True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "容量", "presDtl_weight", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配藥價", "presDtl_disp_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配藥價", "presDtl_exp_day_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "可用參考量", "usable_stk", 95, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                GV.addColumn(pdgPress_Detail, "存量", "currentStk_herb_stk", 95, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)

                ' In the tc, sc and fallback branches the remark column depends on psType; the en
                ' branch always gives it the preparation list.
                If CDbl(psType) = 0 Then
                    GV.addColumn(pdgPress_Detail, "備註", "presDtl_remark", 0, , , True)
                Else
                    GV.addColumn(pdgPress_Detail, "煎法", "presDtl_remark", 75, 3, True, , 1, , , psPresPreparation)
                End If
                GV.addColumn(pdgPress_Detail, "次序", "presDtl_order", 0, , , True)
                GV.addColumn(pdgPress_Detail, "配藥", "presDtl_dispense", 0, , , True)
                GV.addColumn(pdgPress_Detail, "最少存量", "minstk", 0, , , True)
                GV.addColumn(pdgPress_Detail, "禁慎藥ID", "allergy_id", 0, , , True)
                GV.addColumn(pdgPress_Detail, "安全量", "safestk", 75, , CBool(IIf(CDbl(psType) = 0, False, True)), True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                '0 = crude
                '1 = dispense non exceptional
                If CDbl(psType) = 1 Then
                    GV.addColumn(pdgPress_Detail, "名貴藥材上限", "presDtl_exp_max_unit", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名貴藥材金額", "presDtl_exp_unit_cost", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名貴藥材金額", "presDtl_exp_cost", 125, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                    GV.addColumn(pdgPress_Detail, "處方單位", "herb_pres_unit_tc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_sc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_en", 0, , , True, 1)
                End If
            Case "sc"
                GV.addColumn(pdgPress_Detail, "", "pres_id", 0)
                GV.addColumn(pdgPress_Detail, "编号", "herb_id", 0) 'hidden column for item_id, require by datatable for packing
                GV.addColumn(pdgPress_Detail, "名称", "presDtl_name_sc", 140, 0, True, True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_tc", 0, , , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_lt", 0, , , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_py", 0, , , True)
                GV.addColumn(pdgPress_Detail, "品牌", "presDtl_brand_sc", 90, 3, True, , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_tc", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_en", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "类", "presDtl_combo", 30, , True, True)
                GV.addColumn(pdgPress_Detail, "用量", "presDtl_qty", 55, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)

                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_sc", 50, 3, True, , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_tc", 0, 3, , , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_en", 0, 3, False, , , , , psUnit)

                GV.addColumn(pdgPress_Detail, "倍", "presDtl_ratio", 30, , True, True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "容量", "presDtl_weight", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配药价", "presDtl_disp_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配药价", "presDtl_exp_day_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "可用参考量", "usable_stk", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                GV.addColumn(pdgPress_Detail, "存量", "currentStk_herb_stk", 65, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                If CDbl(psType) = 0 Then
                    GV.addColumn(pdgPress_Detail, "备注", "presDtl_remark", 0, , , True)
                Else
                    GV.addColumn(pdgPress_Detail, "煎法", "presDtl_remark", 75, 3, True, , 1, , , psPresPreparation)
                End If
                GV.addColumn(pdgPress_Detail, "次序", "presDtl_order", 0, , , True)
                GV.addColumn(pdgPress_Detail, "配药", "presDtl_dispense", 0, , , True)
                GV.addColumn(pdgPress_Detail, "最少存量", "minstk", 0, , , True)
                GV.addColumn(pdgPress_Detail, "禁慎药ID", "allergy_id", 0, , , True)
                GV.addColumn(pdgPress_Detail, "安全量", "safestk", 75, , CBool(IIf(CDbl(psType) = 0, False, True)), True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                '0 = crude
                '1 = dispense non exceptional
                If CDbl(psType) = 1 Then
                    GV.addColumn(pdgPress_Detail, "名贵药材上限", "presDtl_exp_max_unit", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名贵药材金额", "presDtl_exp_unit_cost", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名贵药材金额", "presDtl_exp_cost", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                    GV.addColumn(pdgPress_Detail, "处方单位", "herb_pres_unit_sc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_tc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_en", 0, , , True, 1)
                End If
            ' English layout: psItemEngName chooses which English name column is the visible Item
            ' Name. "lt" selects the lt column and any other value selects py; ValidateHerbStatus
            ' and ValidatePresContent append the same suffix when naming items.
            Case "en"
                GV.addColumn(pdgPress_Detail, "", "pres_id", 0)
                GV.addColumn(pdgPress_Detail, "itemNo", "herb_id", 0) 'hidden column for item_id, require by datatable for packing
                If psItemEngName = "lt" Then
                    GV.addColumn(pdgPress_Detail, "Item Name", "presDtl_name_en_lt", 140, 0, True, True)
                    GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_py", 0, , , True)
                Else
                    GV.addColumn(pdgPress_Detail, "Item Name", "presDtl_name_en_py", 140, 0, True, True)
                    GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_lt", 0, , , True)
                End If
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_tc", 0, , , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_sc", 0, , , True)
                GV.addColumn(pdgPress_Detail, "Brand", "presDtl_brand_en", 90, 3, True, , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_tc", 0, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_sc", 0, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "Type", "presDtl_combo", 60, , True, True)
                GV.addColumn(pdgPress_Detail, "Qty.", "presDtl_qty", 50, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)

                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_en", 50, 3, True, , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_tc", 50, 3, , , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_sc", 50, 3, , , , , , psUnit)

                GV.addColumn(pdgPress_Detail, "R.", "presDtl_ratio", 30, , True, True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "Weight", "presDtl_weight", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "Disp. Cost", "presDtl_disp_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "Disp. Day", "presDtl_exp_day_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "Ref. Qty.", "usable_stk", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                GV.addColumn(pdgPress_Detail, "Stk.", "currentStk_herb_stk", 65, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                GV.addColumn(pdgPress_Detail, "Remark", "presDtl_remark", 75, 3, True, , 1, , , psPresPreparation)
                GV.addColumn(pdgPress_Detail, "Order", "presDtl_order", 0, , , True)
                GV.addColumn(pdgPress_Detail, "Disp.", "presDtl_dispense", 0, , , True)
                GV.addColumn(pdgPress_Detail, "Min. Stk.", "minstk", 0, , , True)
                GV.addColumn(pdgPress_Detail, "allergy ID", "allergy_id", 0, , , True)
                GV.addColumn(pdgPress_Detail, "Safe Lvl.", "safestk", 75, , CBool(IIf(CDbl(psType) = 0, False, True)), True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                '0 = crude
                '1 = dispense non exceptional
                If CDbl(psType) = 1 Then
                    GV.addColumn(pdgPress_Detail, "Exp. Max Unit", "presDtl_exp_max_unit", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "Exp. Max Amt.", "presDtl_exp_unit_cost", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "Exp. Amt.", "presDtl_exp_cost", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                    GV.addColumn(pdgPress_Detail, "Pres. Unit", "herb_pres_unit_en", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "Pres. Unit", "herb_pres_unit_tc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "Pres. Unit", "herb_pres_unit_sc", 0, , , True, 1)
                End If
            ' Unknown language codes reuse the traditional Chinese headers and data properties.
            Case Else
                GV.addColumn(pdgPress_Detail, "", "pres_id", 0)
                GV.addColumn(pdgPress_Detail, "編號", "herb_id", 0) 'hidden column for item_id, require by datatable for packing
                GV.addColumn(pdgPress_Detail, "名稱", "presDtl_name_tc", 140, 0, True, True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_sc", 0, , , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_lt", 0, , , True)
                GV.addColumn(pdgPress_Detail, "", "presDtl_name_en_py", 0, , , True)
                GV.addColumn(pdgPress_Detail, "品牌", "presDtl_brand_tc", 90, 3, True, , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_sc", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "", "presDtl_brand_en", 90, 3, , , , , , psBrand)
                GV.addColumn(pdgPress_Detail, "類", "presDtl_combo", 30, , True, True)
                GV.addColumn(pdgPress_Detail, "用量", "presDtl_qty", 55, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)

                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_tc", 50, 3, True, , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_sc", 0, 3, , , , , , psUnit)
                GV.addColumn(pdgPress_Detail, "", "presDtl_unit_en", 0, 3, , , , , , psUnit)

                GV.addColumn(pdgPress_Detail, "倍", "presDtl_ratio", 30, , True, True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "容量", "presDtl_weight", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配藥價", "presDtl_disp_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "配藥價", "presDtl_exp_day_cost", 0, , , True, , , DataGridViewContentAlignment.MiddleCenter)
                GV.addColumn(pdgPress_Detail, "可用參考量", "usable_stk", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                GV.addColumn(pdgPress_Detail, "存量", "currentStk_herb_stk", 65, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                If CDbl(psType) = 0 Then
                    GV.addColumn(pdgPress_Detail, "備註", "presDtl_remark", 0, , , True)
                Else
                    GV.addColumn(pdgPress_Detail, "煎法", "presDtl_remark", 75, 3, True, , 1, , , psPresPreparation)
                End If
                GV.addColumn(pdgPress_Detail, "次序", "presDtl_order", 0, , , True)
                GV.addColumn(pdgPress_Detail, "配藥", "presDtl_dispense", 0, , , True)
                GV.addColumn(pdgPress_Detail, "最少存量", "minstk", 0, , , True)
                GV.addColumn(pdgPress_Detail, "禁慎藥ID", "allergy_id", 0, , , True)
                GV.addColumn(pdgPress_Detail, "安全量", "safestk", 75, , CBool(IIf(CDbl(psType) = 0, False, True)), True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                '0 = crude
                '1 = dispense non exceptional
                If CDbl(psType) = 1 Then
                    GV.addColumn(pdgPress_Detail, "名貴藥材上限", "presDtl_exp_max_unit", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名貴藥材金額", "presDtl_exp_unit_cost", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "名貴藥材金額", "presDtl_exp_cost", 85, , True, True, , "####0.0", DataGridViewContentAlignment.MiddleRight)
                    GV.addColumn(pdgPress_Detail, "處方單位", "herb_pres_unit_tc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_sc", 0, , , True, 1)
                    GV.addColumn(pdgPress_Detail, "", "herb_pres_unit_en", 0, , , True, 1)
                End If
        End Select
        ' Walks every column in the grid, including any the caller added before this call.
        ' Matching on DataPropertyName rather than header text lets the brand, unit, quantity and
        ' remark columns get the selection color whichever language branch created them.
        For lngCounter As Integer = 0 To pdgPress_Detail.ColumnCount - 1
            With pdgPress_Detail
                Select Case .Columns.Item(lngCounter).DataPropertyName
                    Case "presDtl_brand_tc", "presDtl_brand_sc", "presDtl_brand_en"
                        .Columns.Item(lngCounter).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                    Case "presDtl_unit_tc", "presDtl_unit_sc", "presDtl_unit_en"
                        .Columns.Item(lngCounter).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                    Case "presDtl_qty"
                        .Columns.Item(lngCounter).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                    Case "presDtl_remark"
                        .Columns.Item(lngCounter).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                End Select
            End With

        Next lngCounter


    End Sub

    ''' <summary>
    ''' Loads the prescription list for a consultation, forwarding iGetRedisp to the SQL builder.
    ''' The result replaces the shared db field and is returned.
    ''' </summary>
    Public Function RefreshPresList(ByVal sConsultNo As String, Optional iGetRedisp As Integer = 0) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetPresList(sConsultNo, iGetRedisp))
        Return db
    End Function

    ''' <summary>
    ''' isChinaVer is forwarded to the SQL builder; like RefreshPresList, this replaces and returns
    ''' the shared db field.
    ''' </summary>
    Public Function RefreshPresDtl(ByVal sConsultNo As String, Optional isChinaVer As Boolean = False) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetPresDetail(sConsultNo, isChinaVer))
        Return db
    End Function

    ''' <summary>
    ''' Uses a local clsDB and leaves the shared field untouched. The query must return at least one
    ''' row; the first cell of the first row goes through CInt, so a missing row or a NULL raises to
    ''' the caller.
    ''' </summary>
    Public Function GetPresDtlExpCount(ByVal sConsultNo As String) As Integer
        Dim db As New clsDB(clsSQL.frmConsultation_GetPresDtlExpCount(sConsultNo))

        Return CInt(db.DataTable.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Finds a free stock adjustment key. It reads the current key, and while that key already
    ''' exists in stock_adjust it advances the key and reads again, at most 50 times. For example,
    ''' if the stored key and the next one are both taken, two increments give the third candidate.
    ''' After 50 increments the last candidate is returned even if still taken, and any exception
    ''' yields an empty string that callers have to check for.
    ''' </summary>
    Public Function generateStkAdjID() As String
        Dim db As New clsDB
        Dim tmpID As String = ""
        Dim counter As Integer = 0

        Try
            tmpID = db.sGetPrimaryKey("stkAdj_id", "")

            ' And evaluates both operands, so the existence query also runs on the pass where
            ' counter has reached 50.
            Do While db.bHasPrimaryKey("stock_adjust", "stkAdj_id", tmpID) And counter < 50
                db.bIncreasePrimaryKey("stkAdj_id", "")
                tmpID = db.sGetPrimaryKey("stkAdj_id", "")
                counter += 1
            Loop

            Return tmpID
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the preparation-method list for the remark column from the query rows plus a blank
    ''' entry with id 0 inserted at table position 0, so a cell can hold no method. Names are taken
    ''' from the msLang column and trimmed. The array is both stored in the ByRef argument and
    ''' returned. On error the exception goes to EL.errLog and the argument comes back as the caller
    ''' passed it, possibly Nothing.
    ''' </summary>
    Public Function getPresPreparation(ByRef psPresPreparation() As String) As String()
        Try
            Dim dvPresPreparation As New DataView
            Dim impliedRec As DataRow
            Dim tempStrArray(-1) As String

            ' Reassigns the shared db field, so this lookup replaces any earlier read held there.
            db = New clsDB(clsSQL.PresPreparation)
            impliedRec = db.DataTable.NewRow
            impliedRec("presMethod_id") = 0
            impliedRec("presMethod_order") = 0
            impliedRec("presMethod_name_tc") = ""
            impliedRec("presMethod_name_sc") = ""
            impliedRec("presMethod_name_en") = ""
            db.DataTable.Rows.InsertAt(impliedRec, 0)

            dvPresPreparation = db.DataView

            ' VB arrays are sized by upper bound, so Count - 1 gives an empty array when the view
            ' has no rows.
            ReDim tempStrArray(dvPresPreparation.Count - 1)
            For lngCounter As Integer = 0 To dvPresPreparation.Count - 1
                tempStrArray(lngCounter) = dvPresPreparation.Item(lngCounter)("presMethod_name_" & msLang).ToString.Trim
            Next
            psPresPreparation = tempStrArray
            Return psPresPreparation
        Catch ex As Exception
            EL.errLog(ex)
            Return psPresPreparation
        End Try
    End Function

    ''' <summary>
    ''' Looks up an item by name and brand in a copy of the item list, so the caller's view keeps
    ''' its filter. The name may equal any of the four name columns, with or without a leading *,
    ''' and the brand must equal herb_brand_long; the first match fills the ByRef outputs. With no
    ''' match only psItemNo (empty) and piDispense (False) are reset, while the unit, stock and
    ''' ratio outputs keep the caller's values. Returns the item number, or an empty string on no
    ''' match or error.
    ''' </summary>
    Public Function chkBrand(ByVal pdvItemList As DataView, ByVal psItemName As String, ByVal psBrand As String, ByRef psItemNo As String, ByRef piDispense As Boolean, ByRef psItemUnit As String, ByRef pdCurrStk As Double, ByRef pdItemRatio As Double) As String
        Try
            Dim tmpDataView As New DataView(pdvItemList.Table.Copy)

            ' Quotes are doubled because the name is placed inside a RowFilter string literal, so
            ' a'b becomes a''b. psItemName is ByVal, so the caller's text is unchanged.
            psItemName = psItemName.Replace("'", "''")
            ' The filter uses = rather than LIKE, so * is a literal character: '*X' only matches a
            ' stored name that begins with an asterisk followed by the searched text.
            tmpDataView.RowFilter = "(herb_name_tc = '" & psItemName & "' or herb_name_sc = '" & psItemName & "'  or herb_name_en_lt = '" & psItemName & "'  or herb_name_en_py = '" & psItemName & "'" & _
                                    " or herb_name_tc = '*" & psItemName & "' or herb_name_sc = '*" & psItemName & "' or herb_name_en_lt = '*" & psItemName & "' or herb_name_en_py = '*" & psItemName & "') and herb_brand_long = '" & psBrand.Replace("'", "''") & "'"

            If tmpDataView.Count > 0 Then
                'Item found
                psItemNo = CStr(tmpDataView(0)("herb_id"))
                piDispense = CBool(tmpDataView(0)("herb_type"))
                psItemUnit = CStr(tmpDataView(0)("herb_pres_unit_" & msLang))
                ' DBNull and blank both give "" from ToString, so a missing stock value is read as
                ' 0.
                pdCurrStk = CDbl(IIf(tmpDataView(0)("currentStk_herb_stk").ToString = "", 0, tmpDataView(0)("currentStk_herb_stk")))
                pdItemRatio = CDbl(tmpDataView(0)("herb_ratio"))
                tmpDataView.RowFilter = ""
            Else
                'No ItemPrice matched
                psItemNo = ""
                piDispense = False
                tmpDataView.RowFilter = ""
            End If

            Return psItemNo
        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes the detail rows before the prescription header through the caller's dbSave. And
    ''' evaluates both calls, so the header delete also runs when the detail delete fails. The
    ''' result is True only when both succeed; otherwise the function reaches its end and returns
    ''' the default False.
    ''' </summary>
    Public Function DeletePrescription(ByVal sConsultNo As String, ByVal dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_DeletePrescriptionDetail(sConsultNo), True) And dbSave.bExNonQuery(clsSQL.frmConsultation_DeletePrescription(sConsultNo), True) Then
                Return True
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every row of pdvPresDetail as a prescription detail, then updates the staff member's
    ''' frequent-item records. Rows are addressed by position: the SQL builder receives the view and
    ''' a row index, which is why the filter is cleared first. The first failing statement returns
    ''' False without undoing statements already run here. Any exception goes to EL.errLog and also
    ''' returns False.
    ''' </summary>
    Public Function SavePrescriptionDetail(ByVal psConsultNo As String, _
                              ByVal psPatNo As String, _
                              ByVal psRegNo As String, _
                              ByVal psStaffNo As String, _
                              ByVal psStaffName As String, _
                              ByVal psCMPCode As String, _
                              ByVal pdvPresDetail As DataView, _
                              ByVal psCreateBy As String, _
                              ByVal pdtCreateDt As Date, _
                              ByVal iItemUnit As Integer, _
                              ByRef dbSave As clsDB, _
                              Optional dtFreqItem As DataTable = Nothing) As Boolean
        Try
            Dim dPresDispQty As Double = 0
            Dim sItemUnit As String = ""

            pdvPresDetail.RowFilter = ""

            'Save Prescription Detail
            If pdvPresDetail.Count > 0 Then
                Dim lngCounter As Integer
                For lngCounter = 0 To pdvPresDetail.Count - 1
                    ' The quantity text is converted to Double implicitly, so a blank quantity
                    ' throws and lands in the Catch.
                    dPresDispQty = pdvPresDetail(lngCounter)("presDtl_qty").ToString
                    sItemUnit = pdvPresDetail(lngCounter)("presDtl_unit_" & msLang).ToString
                    If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescriptionDetail(psConsultNo, _
                          psPatNo, _
                          psRegNo, _
                          psStaffName, _
                          psCMPCode, _
                          pdvPresDetail, _
                          lngCounter, _
                          psCreateBy, _
                          pdtCreateDt), True) = False Then
                        Return False
                    End If
                Next

                'CMP frequent items
                Dim dt As DataTable = pdvPresDetail.ToTable(True, "herb_id")
                For lngCounter = 0 To dt.Rows.Count - 1
                    If Not dtFreqItem Is Nothing Then
                        If dtFreqItem.Select("herb_id = '" & dt.Rows(lngCounter)("herb_id") & "'").Length > 0 Then
                            If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdateCMPItemFreq(psStaffNo, CStr(dt.Rows(lngCounter)("herb_id"))), True) = False Then
                                Return False
                            End If
                        Else
                            If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertCMPItemFreq(psStaffNo, CStr(dt.Rows(lngCounter)("herb_id"))), True) = False Then
                                Return False
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    Public Function GetFreqItem(ByVal psStaffNo As String) As clsDB

        db = New clsDB(clsSQL.frmConsultation_GetCMPItemFreq(psStaffNo))
        Return db

    End Function

    ''' <summary>
    ''' Inserts one prescription header per list row that has at least one detail row; prescriptions
    ''' with no details are skipped. The detail view's filter is switched to each pres_id in turn
    ''' and left on the last one, so a grid bound to that view shows only that prescription
    ''' afterwards. The two calls differ only in the staff name argument, staff_name or an empty
    ''' string, and the last two flags are fixed to True and False.
    ''' </summary>
    Public Function SavePrescription(ByVal psConsultNo As String, ByVal psPatNo As String, _
                                       ByVal psRegNo As String, _
                                       ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                       ByVal psCMPCode As String, _
                                       ByVal pdvPresList As DataView, ByVal pdvPresDetail As DataView, _
                                       ByVal psCreateBy As String, ByVal pdtCreateDt As Date, _
                                       ByRef dbSave As clsDB, Optional staff_name As String = "") As Boolean
        Try
            'Save Prescription
            pdvPresList.RowFilter = ""
            pdvPresDetail.RowFilter = ""
            Dim lngCounter As Integer
            For lngCounter = 0 To pdvPresList.Count - 1
                pdvPresDetail.RowFilter = "pres_id = '" & pdvPresList(lngCounter)("pres_id") & "'"

                'Save Prescription
                If pdvPresDetail.Count > 0 Then
                    If staff_name <> "" Then
                        If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescription(psConsultNo, psPatNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvPresList, lngCounter, psCreateBy, pdtCreateDt, staff_name, True, False), True) = False Then
                            Return False
                        End If
                    Else
                        If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescription(psConsultNo, psPatNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvPresList, lngCounter, psCreateBy, pdtCreateDt, "", True, False), True) = False Then
                            Return False
                        End If
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes headers and then details through the caller's dbSave. Unlike SavePrescription it
    ''' tests for detail rows with ToTable().Select, which searches a copy and leaves
    ''' pdvPresDetail's filter alone, and it forwards iDispAtSite and iFromReDispense. Detail rows
    ''' and frequent-item records follow the same rules as SavePrescriptionDetail, except that the
    ''' traditional Chinese staff name goes to each detail insert. It stops at the first failing
    ''' statement.
    ''' </summary>
    Public Function Full_SavePrescription(ByVal psConsultNo As String, _
                                      ByVal psPatNo As String, _
                                      ByVal psRegNo As String, _
                                      ByVal psStaffNo As String, _
                                      ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                      ByVal psCMPCode As String, _
                                      ByVal pdvPresList As DataView, _
                                      ByVal pdvPresDetail As DataView, _
                                      ByVal psCreateBy As String, _
                                      ByVal pdtCreateDt As Date, _
                                      ByVal iItemUnit As Integer, _
                                      ByRef dbSave As clsDB, _
                                      Optional staff_name As String = "", _
                                      Optional dtFreqItem As DataTable = Nothing, _
                                      Optional iDispAtSite As Boolean = True, _
                                      Optional iFromReDispense As Boolean = False) As Boolean
        Try
            'Save Prescription
            pdvPresList.RowFilter = ""
            pdvPresDetail.RowFilter = ""
            Dim lngCounter As Integer
            For lngCounter = 0 To pdvPresList.Count - 1
                ' The view's filter was cleared just above, so ToTable includes every current
                ' detail row when searching for this pres_id.
                If pdvPresDetail.ToTable.Select("pres_id = '" & pdvPresList.Item(lngCounter)("pres_id") & "'").Length > 0 Then
                    If staff_name <> "" Then
                        If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescription(psConsultNo, psPatNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvPresList, lngCounter, psCreateBy, pdtCreateDt, staff_name, iDispAtSite, iFromReDispense), True) = False Then
                            Return False
                        End If
                    Else
                        If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescription(psConsultNo, psPatNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvPresList, lngCounter, psCreateBy, pdtCreateDt, "", iDispAtSite, iFromReDispense), True) = False Then
                            Return False
                        End If

                    End If
                End If
            Next

            'Save Prescription Detail
            Dim dPresDispQty As Double = 0
            Dim sItemUnit_tc As String = ""
            Dim sItemUnit_sc As String = ""
            Dim sItemUnit_en As String = ""

            pdvPresDetail.RowFilter = ""

            If pdvPresDetail.Count > 0 Then
                For lngCounter = 0 To pdvPresDetail.Count - 1
                    dPresDispQty = pdvPresDetail(lngCounter)("presDtl_qty").ToString
                    sItemUnit_tc = pdvPresDetail(lngCounter)("presDtl_unit_tc").ToString
                    sItemUnit_sc = pdvPresDetail(lngCounter)("presDtl_unit_sc").ToString
                    sItemUnit_en = pdvPresDetail(lngCounter)("presDtl_unit_en").ToString
                    If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPrescriptionDetail(psConsultNo, _
                          psPatNo, _
                          psRegNo, _
                          psStaffName_tc, _
                          psCMPCode, _
                          pdvPresDetail, _
                          lngCounter, _
                          psCreateBy, _
                          pdtCreateDt), True) = False Then
                        Return False
                    End If
                Next

                'CMP frequent items
                Dim dt As DataTable = pdvPresDetail.ToTable(True, "herb_id")
                For lngCounter = 0 To dt.Rows.Count - 1
                    If Not dtFreqItem Is Nothing Then
                        If dtFreqItem.Select("herb_id = '" & dt.Rows(lngCounter)("herb_id") & "'").Length > 0 Then
                            If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdateCMPItemFreq(psStaffNo, CStr(dt.Rows(lngCounter)("herb_id"))), True) = False Then
                                Return False
                            End If
                        Else
                            If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertCMPItemFreq(psStaffNo, CStr(dt.Rows(lngCounter)("herb_id"))), True) = False Then
                                Return False
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that every non-deleted detail row's herb_id still exists in pdtItemList. Each missing
    ''' herb adds a line like &lt;name(id)&gt; from the display-language name column; for en the
    ''' psItemEngName suffix is appended, so lt reads presDtl_name_en_lt. Any missing herb shows one
    ''' warning box and returns False, and an exception is logged and also returns False.
    ''' </summary>
    Public Function ValidateHerbStatus(ByVal pdtPresDetail As DataTable, ByVal pdtItemList As DataTable, ByVal psItemEngName As String) As Boolean
        Try
            Dim sDisabledRow As String = ""

            For Each pdrRow As DataRow In pdtPresDetail.Rows
                ' Deleted rows are skipped because reading a field of a deleted DataRow throws.
                If pdrRow.RowState <> DataRowState.Deleted Then
                    If pdtItemList.Select("herb_id = '" & pdrRow("herb_id") & "'").Length = 0 Then
                        sDisabledRow += "<" & pdrRow("presDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "")) & "(" & pdrRow("herb_id") & ")>" & vbCrLf
                    End If
                End If
            Next

            If sDisabledRow.Length > 0 Then
                Select Case msLang
                    Case "tc"
                        MsgBox("以下藥物已經被停用: " & vbCrLf & sDisabledRow, MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("以下药物已经被停用: " & vbCrLf & sDisabledRow, MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("The following item(s) has/have been disabled: " & vbCrLf & sDisabledRow, MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("以下藥物已經被停用: " & vbCrLf & sDisabledRow, MsgBoxStyle.Exclamation, "提示")
                End Select


                Return False
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that today's stock at psLocationID covers the prescribed quantities. dtStk gets one
    ''' row per stocked herb with zeroed pendingQty, completedQty and presQty. Each on-site
    ''' prescription's converted quantity is added to presQty, and other dispenses from today's
    ''' registrations go to pendingQty or back to stock depending on the three mode flags. Every
    ''' herb whose stock minus pending, completed and prescribed falls below zero is appended to the
    ''' ByRef sPresItem. Errors, including a detail herb missing from pdtItemList, are logged and
    ''' return False.
    ''' </summary>
    Public Function ValidateCurrentStock(ByVal pdvPresList As DataView, ByVal pdvPresDetail As DataView, ByRef sPresItem As String, ByVal pdtItemList As DataTable, _
                                         ByVal psLocationID As String, ByVal psItemEngName As String, _
                                         ByVal pbIsRedispense As Boolean, ByVal psRegNo As String, ByVal pbReEdit As Boolean, ByVal pbBeforeAdjust As Boolean) As Boolean
        Try
            pdvPresDetail.RowFilter = ""
            pdvPresList.RowFilter = ""

            Dim strSQL As String = ""
            Dim dtRegID As New DataTable
            Dim arlRegID As New ArrayList
            Dim regID As String = ""

            'Check current stock
            strSQL = " SELECT reg_id FROM registration WHERE YEAR(registration.reg_start_time) =  '" & Now.Year & "'"
            strSQL += " AND MONTH(registration.reg_start_time) =  '" & Now.Month & "'"
            strSQL += " AND DAY(registration.reg_start_time) =  '" & Now.Day & "'"
            strSQL += " AND location_id = '" & sEscapeSQL(psLocationID) & "'"

            dtRegID = (New clsDB(strSQL)).DataTable
            For Each rw As DataRow In dtRegID.Rows
                arlRegID.Add("'" & rw("reg_id") & "'")
            Next
            ' An empty IN () list is invalid SQL, so when there are no registrations today the
            ' list becomes '' and matches nothing.
            If arlRegID.Count = 0 Then
                regID = "''"
            Else
                regID = String.Join(",", arlRegID.ToArray())
            End If

            strSQL = " SELECT"
            strSQL += " dispense.reg_id,"
            strSQL += " dispense.dispense_id,"
            strSQL += " dispense.dispense_no,"
            strSQL += " dispense_detail.herb_id,"
            strSQL += " dispense_detail.dispenseDtl_status_tc,"
            ' Each dispense detail counts its dispensed quantity, or its prescribed quantity while
            ' the dispensed quantity is still 0. SeparateToDisp creates details with a dispensed
            ' quantity of 0, so new pending rows count at their prescribed amount. Only on-site
            ' dispenses at this location are included.
            strSQL += " Sum(IF(dispense_detail.dispenseDtl_dispense_qty = 0,dispense_detail.dispenseDtl_pres_qty,dispense_detail.dispenseDtl_dispense_qty)) AS presDtl_qty,"
            strSQL += " herb.herb_ratio,"
            strSQL += " dispense_detail.dispenseDtl_unit_tc,"
            strSQL += " dispense_detail.dispenseDtl_unit_sc,"
            strSQL += " dispense_detail.dispenseDtl_unit_en,"
            strSQL += " herb.herb_pres_unit_tc,"
            strSQL += " herb.herb_pres_unit_sc,"
            strSQL += " herb.herb_pres_unit_en"
            strSQL += " FROM"
            strSQL += " dispense"
            strSQL += " INNER JOIN dispense_detail ON dispense.dispense_id = dispense_detail.dispense_id"
            strSQL += " AND dispense.dispense_no = dispense_detail.dispense_no"
            strSQL += " INNER JOIN herb ON dispense_detail.herb_id = herb.herb_id"
            strSQL += " WHERE dispense.reg_id in (" & regID & ")"
            strSQL += " AND dispense_detail.location_id = '" & sEscapeSQL(psLocationID) & "'"
            strSQL += " AND dispense.disp_at_site = '1'"
            strSQL += " GROUP BY"
            strSQL += " reg_id,"
            strSQL += " dispense_id,"
            strSQL += " dispense_no,"
            strSQL += " herb_id,"
            strSQL += " dispenseDtl_unit_tc,"
            strSQL += " herb_pres_unit_tc"

            ' dtRefStk holds every on-site dispense of today's registrations whatever its status,
            ' because the modes below need both pending and dispensed rows.
            Dim dtRefStk As DataTable = (New clsDB(strSQL)).DataTable

            ' The literal 0.0 columns give dtStk numeric accumulators that the loop below adds to.
            strSQL = "SELECT cs.herb_id, herb_name_tc, herb_name_sc, herb_name_en_py, herb_name_en_lt, " & _
                     " currentStk_herb_stk, 0.0 AS pendingQty, 0.0 as completedQty, 0.0 as presQty " & _
                     " FROM current_stock cs LEFT JOIN herb h ON cs.herb_id = h.herb_id " & _
                     " WHERE cs.location_id = '" & sEscapeSQL(psLocationID) & "'"

            Dim dtStk As DataTable = (New clsDB(strSQL)).DataTable
            Dim dPresCount As Double = 0
            Dim dPresQty As Double = 0
            Dim iDay As Integer = 0
            Dim arlPendingHerb As New ArrayList
            ' Prescriptions are read from the underlying table, so the caller's filter on
            ' pdvPresList hides none of them.
            For Each drPresList As DataRow In pdvPresList.Table.Rows
                If drPresList.RowState <> DataRowState.Deleted Then
                    ' A blank disp_at_site is written back as 1 on the caller's own prescription
                    ' row; rows holding 0 are not counted at all.
                    If drPresList("disp_at_site").ToString() = "" Then
                        drPresList("disp_at_site") = 1
                    End If

                    If drPresList("disp_at_site") = 0 Then
                        Continue For
                    End If

                    If drPresList("pres_day") Is Nothing Then
                        iDay = 1
                    Else
                        iDay = CInt(drPresList("pres_day"))
                    End If

                    ' Table.Select searches the table's current rows regardless of the view's
                    ' filter.
                    For Each drPresDtl As DataRow In pdvPresDetail.Table.Select("pres_id = '" & drPresList("pres_id") & "'")
                        If drPresDtl.RowState <> DataRowState.Deleted Then
                            Dim sItemID As String = drPresDtl("herb_id").ToString
                            ' Both lookups take element 0 of the match from pdtItemList, so a herb
                            ' missing from that list throws and the method returns False.
                            Dim sItemUnit As String = CStr(pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_pres_unit_" & msLang))
                            Dim sPresUnit As String = drPresDtl("presDtl_unit_" & msLang).ToString
                            Dim sRatio As String = CStr(pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_ratio"))

                            Dim dCurrStk As Double = 0

                            If dtStk.Select("herb_id = '" & sItemID & "'").Length > 0 Then
                                dCurrStk = CDbl(dtStk.Select("herb_id = '" & sItemID & "'")(0)("currentStk_herb_stk"))
                            End If
                            dPresQty = CDbl(drPresDtl("presDtl_qty"))
                            ' Converts the daily quantity into the item's prescribing unit,
                            ' multiplies by pres_day and rounds to one decimal. Example: 6 qian a
                            ' day for an item kept in grams is 18.0 g, and 5 days add 90.0 to
                            ' presQty.
                            dPresCount = CDbl(Format(CDbl(UnitConversion(dPresQty, CDbl(sRatio), sPresUnit, sItemUnit) * iDay), "0.0"))

                            ' presQty only grows when the herb has exactly one stock row; a herb
                            ' with no stock row at this location never becomes a modified row and
                            ' is not checked.
                            If dtStk.Select("herb_id = '" & sItemID & "'").Length = 1 Then
                                dtStk.Select("herb_id = '" & sItemID & "'")(0)("presQty") += dPresCount
                            End If

                            'calculate pending qty, once for each herb however many detail rows name it
                            If arlPendingHerb.Contains(sItemID) Then Continue For
                            arlPendingHerb.Add(sItemID)
                            For Each drRefStk As DataRow In dtRefStk.Select("herb_id = '" & sItemID & "'")
                                ' Mode one, a redispense or a first edit that is not a
                                ' before-adjust check: every pending detail from today counts,
                                ' including this registration's own.
                                If (pbIsRedispense Or Not pbReEdit) AndAlso Not pbBeforeAdjust Then
                                    If drRefStk("dispenseDtl_status_tc") = "未調配" Then
                                        'do not add reg_id condition, all are pending
                                        dtStk.Select("herb_id = '" & sItemID & "'")(0)("pendingQty") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                    End If
                                Else
                                    ' Mode two, a re-edit: pending rows from other registrations
                                    ' count. This registration's dispensed rows are added both to
                                    ' stock and to completedQty, so the two cancel in the final
                                    ' test; stock 100 plus completed 20 gives 120 - 20 = 100.
                                    If pbReEdit Then
                                        'add completedQty, while excluding already dispensed
                                        If drRefStk("dispenseDtl_status_tc") = "未調配" AndAlso drRefStk("reg_id") <> psRegNo Then
                                            dtStk.Select("herb_id = '" & sItemID & "'")(0)("pendingQty") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                        End If

                                        If drRefStk("dispenseDtl_status_tc") = "已調配" AndAlso drRefStk("reg_id") = psRegNo Then
                                            dtStk.Select("herb_id = '" & sItemID & "'")(0)("currentStk_herb_stk") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                            dtStk.Select("herb_id = '" & sItemID & "'")(0)("completedQty") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                        End If
                                    Else
                                        ' Mode three, a before-adjust check without re-edit:
                                        ' pending rows count as in mode two, but this
                                        ' registration's dispensed rows are added back to stock
                                        ' only, raising the amount available.
                                        If pbBeforeAdjust Then
                                            'exclude pending of this registration, add back already dispensed
                                            If drRefStk("dispenseDtl_status_tc") = "未調配" AndAlso drRefStk("reg_id") <> psRegNo Then
                                                dtStk.Select("herb_id = '" & sItemID & "'")(0)("pendingQty") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                            End If

                                            If drRefStk("dispenseDtl_status_tc") = "已調配" AndAlso drRefStk("reg_id") = psRegNo Then
                                                dtStk.Select("herb_id = '" & sItemID & "'")(0)("currentStk_herb_stk") += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), sItemUnit)
                                            End If

                                        End If
                                    End If
                                End If
                            Next

                        End If
                    Next
                End If
            Next

            ' Only dtStk rows the loop changed are examined; when none changed, no prescribed herb
            ' has a stock row here and the check passes.
            If dtStk.GetChanges(DataRowState.Modified) Is Nothing Then
                Return True
            Else
                For Each dr As DataRow In dtStk.GetChanges(DataRowState.Modified).Rows
                    'List the items whose pending and prescribed quantities exceed the stock
                    If dr("currentStk_herb_stk") - dr("pendingQty") - dr("completedQty") - dr("presQty") < 0 Then
                        sPresItem += "<" & dr("herb_name_" & msLang & If(msLang = "en", "_" & psItemEngName, "")).ToString & " (" & dr("herb_id") & ")>" & vbCrLf
                    End If
                Next
                ' The test is on the whole ByRef string, so any text the caller left in sPresItem
                ' also makes the result False.
                If sPresItem.Length > 0 Then
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks each prescription in turn and stops at the first problem, returning its message
    ''' through sMsgBox and moving the user to it. It works on the tables' DefaultViews rather than
    ''' the views passed in, and leaves the detail DefaultView filtered to the prescription it
    ''' stopped on, matching the combo box index it sets. pres_day, pres_time, pres_pack and each
    ''' detail quantity must be non-zero. An empty prescription is an error only when there are
    ''' several, and its zero-based index goes to piPresNo; messages number prescriptions from 1.
    ''' </summary>
    Public Function ValidatePresContent(ByVal pdvPresDetail As DataView, ByVal pdvPresList As DataView, _
                                        ByRef pcmbPresID As ComboBox, ByRef pdgPresDtl As DataGridView, _
                                        ByRef pnudPresDay As NumericUpDown, ByRef pnudPresTime As NumericUpDown, _
                                        ByRef sMsgBox As String, ByVal psItemEngName As String, Optional ByRef piPresNo As Integer = 0) As Boolean
        Try
            Dim dvPresList As DataView = pdvPresList.Table.DefaultView
            Dim dvPresDetail As DataView = pdvPresDetail.Table.DefaultView
            Dim drPresList As DataRowView

            dvPresList.RowFilter = ""

            For lngCounter As Integer = 0 To dvPresList.Count - 1
                drPresList = dvPresList.Item(lngCounter)

                dvPresDetail.RowFilter = " pres_id = '" & drPresList("pres_id").ToString & "'"

                If dvPresDetail.Count > 0 Then
                    ' The value passes through ToString and CDbl, so a blank or DBNull entry
                    ' throws and returns False through the Catch, with sMsgBox left unchanged.
                    If CDbl(drPresList("pres_day").ToString) = 0 Then
                        Select Case msLang
                            Case "tc"
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用天數"
                            Case "sc"
                                sMsgBox = "处方 " & lngCounter + 1 & " 没有输入服用天数"
                            Case "en"
                                sMsgBox = "Invaild Day(s) value in prescription " & lngCounter + 1
                            Case Else
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用天數"

                        End Select
                        pcmbPresID.SelectedIndex = lngCounter
                        pnudPresDay.Focus()
                        Return False
                    End If

                    If CDbl(drPresList("pres_time").ToString) = 0 Then
                        Select Case msLang
                            Case "tc"
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用天數"
                            Case "sc"
                                sMsgBox = "处方 " & lngCounter + 1 & " 没有输入服用天数"
                            Case "en"
                                sMsgBox = "Invaild Day(s) in prescription " & lngCounter + 1
                            Case Else
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用天數"

                        End Select
                        pcmbPresID.SelectedIndex = lngCounter
                        pnudPresTime.Focus()
                        Return False
                    End If

                    If CDbl(drPresList("pres_pack").ToString) = 0 Then
                        Select Case msLang
                            Case "tc"
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用包/碗數"
                            Case "sc"
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用包/碗數"
                            Case "en"
                                sMsgBox = "Invaild Pack(s)/Bowl(s) in prescription " & lngCounter + 1
                            Case Else
                                sMsgBox = "處方 " & lngCounter + 1 & " 沒有輸入服用包/碗數"

                        End Select
                        pcmbPresID.SelectedIndex = lngCounter
                        pnudPresTime.Focus()
                        Return False
                    End If

                    For intCounter As Integer = 0 To dvPresDetail.Count - 1
                        If dvPresDetail(intCounter)("presDtl_qty") = 0 Then
                            Select Case msLang
                                Case "tc"
                                    sMsgBox = "處方 " & lngCounter + 1 & " 的 " & dvPresDetail(intCounter)("presDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "")) & " 沒有輸入數量"
                                Case "sc"
                                    sMsgBox = "处方 " & lngCounter + 1 & " 的 " & dvPresDetail(intCounter)("presDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "")) & " 没有输入数量"
                                Case "en"
                                    sMsgBox = "Invaild quantity of " & dvPresDetail(intCounter)("presDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "")) & " in prescription " & lngCounter + 1
                                Case Else
                                    sMsgBox = "處方 " & lngCounter + 1 & " 的 " & dvPresDetail(intCounter)("presDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "")) & " 沒有輸入數量"

                            End Select
                            ' Index 10 is presDtl_qty when AddPresDetailColumns built the grid on
                            ' an empty grid. Using row intCounter assumes the grid shows the same
                            ' filtered rows in the same order as dvPresDetail.
                            pdgPresDtl.CurrentCell = pdgPresDtl.Rows(intCounter).Cells(10)
                            Return False
                        End If
                    Next intCounter

                Else

                    ' With a single prescription an empty item list passes this check.
                    If dvPresList.Count > 1 Then
                        Select Case msLang
                            Case "tc"
                                sMsgBox = "處方 " & lngCounter + 1 & " 內沒有藥物"
                            Case "sc"
                                sMsgBox = "处方 " & lngCounter + 1 & " 内没有药物"
                            Case "en"
                                sMsgBox = "No items in prescription " & lngCounter + 1
                            Case Else
                                sMsgBox = "處方 " & lngCounter + 1 & " 內沒有藥物"

                        End Select

                        piPresNo = lngCounter
                        Return False
                    End If
                End If

            Next lngCounter

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when, within each prescription, every detail row carries the same traditional
    ''' Chinese brand as its first row; brands may differ between prescriptions. Example: brands X,
    ''' X, Y in one prescription give False. The detail view is left filtered to the last
    ''' prescription checked, and a DBNull brand on a first row throws and returns False.
    ''' </summary>
    Public Function chkBrand(ByVal pdvPreslist As DataView, ByVal pdvPresDetail As DataView) As Boolean
        Try
            pdvPreslist.RowFilter = ""
            Dim tmpBrand As String = ""

            For lngCounter As Integer = 0 To pdvPreslist.Count - 1
                pdvPresDetail.RowFilter = "pres_id = '" & pdvPreslist(lngCounter)("pres_id") & "'"
                For lngCounter2 As Integer = 0 To pdvPresDetail.Count - 1
                    If lngCounter2 = 0 Then
                        tmpBrand = CStr(pdvPresDetail(lngCounter2)("presDtl_brand_tc"))
                    Else
                        If tmpBrand <> pdvPresDetail(lngCounter2)("presDtl_brand_tc") Then
                            Return False
                        End If
                    End If
                Next lngCounter2
            Next lngCounter
            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes pres_dispense for every prescription: False when any detail has presDtl_dispense
    ''' False, otherwise True, including prescriptions with no details. When pdvItemList is given,
    ''' detail names are refreshed from a copy of the item list, so the caller's item view keeps its
    ''' filter; details whose herb is absent keep their stored names. Both views are left filtered,
    ''' and errors are only logged.
    ''' </summary>
    Public Sub UpdatePresList(ByRef pdvPresList As DataView, ByRef pdvPresDetail As DataView, Optional ByVal pdvItemList As DataView = Nothing)
        Try
            pdvPresList.RowFilter = ""
            pdvPresDetail.RowFilter = ""

            For lngCounter As Integer = 0 To pdvPresList.Count - 1
                'pres_dispense is false when any detail is not dispensed
                pdvPresDetail.RowFilter = "pres_id = '" & pdvPresList(lngCounter)("pres_id") & "' and presDtl_dispense = False"
                If pdvPresDetail.Count > 0 Then
                    pdvPresList(lngCounter)("pres_dispense") = False
                Else
                    pdvPresList(lngCounter)("pres_dispense") = True
                End If
                ' EndEdit commits the value on the DataRowView to its row before the detail filter
                ' moves to the next prescription.
                pdvPresList(lngCounter).EndEdit()

            Next
            If Not pdvItemList Is Nothing Then
                Dim dvItemList As New DataView
                dvItemList.Table = pdvItemList.Table.Copy
                pdvPresList.RowFilter = ""
                For cntpres As Integer = 0 To pdvPresList.Count - 1
                    pdvPresDetail.RowFilter = "pres_id = '" & pdvPresList(cntpres)("pres_id") & "'"
                    'update if item name use out date     
                    For iCount As Integer = 0 To pdvPresDetail.Count - 1
                        dvItemList.RowFilter = "herb_id = '" & pdvPresDetail(iCount)("herb_id") & "'"
                        If dvItemList.Count > 0 Then
                            pdvPresDetail(iCount)("presDtl_name_tc") = dvItemList(0)("herb_name_tc").ToString
                            pdvPresDetail(iCount)("presDtl_name_sc") = dvItemList(0)("herb_name_sc").ToString
                            pdvPresDetail(iCount)("presDtl_name_en_lt") = dvItemList(0)("herb_name_en_lt").ToString
                            pdvPresDetail(iCount)("presDtl_name_en_py") = dvItemList(0)("herb_name_en_py").ToString
                        End If

                    Next iCount
                Next cntpres

            End If

        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first visible row of pdvPresList receives pres_use, so the caller's filter decides
    ''' which prescription is set; an empty view changes nothing.
    ''' </summary>
    Public Sub UpdatePresUse(ByVal rbtUse As Boolean, ByRef pdvPresList As DataView)
        Try

            If pdvPresList.Count > 0 Then
                pdvPresList(0)("pres_use") = rbtUse
            End If

        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls setClsDB on the shared db object with its own Connection and returns that object, so
    ''' callers holding an earlier return value from this field are working with the same object.
    ''' </summary>
    Public Function GetDispList(ByVal sConsultNo As String) As clsDB

        db.setClsDB(clsSQL.GetDispList(sConsultNo), db.Connection, True)

        Return db

    End Function

    ''' <summary>
    ''' Same pattern as GetDispList for the dispense detail rows.
    ''' </summary>
    Public Function GetDispDetail(ByVal sConsultNo As String) As clsDB

        db.setClsDB(clsSQL.GetDispDetail(sConsultNo), db.Connection, True)

        Return db

    End Function

    ''' <summary>
    ''' Reads the consultation's dispense headers and detail keys through new clsDB objects first,
    ''' then deletes each detail before any header through dbSave, stopping at the first failing
    ''' statement. The consultation id goes through sEscapeSQL because it sits in a quoted literal.
    ''' </summary>
    Public Function DeleteDispense(ByVal sConsultNo As String, ByVal dbSave As clsDB) As Boolean
        Try
            Dim dtDispenseList As DataTable = (New clsDB("SELECT dispense_id, dispense_no FROM tcma.dispense WHERE consult_id = '" & sEscapeSQL(sConsultNo) & "'")).DataTable
            Dim dtDispDtl As DataTable = (New clsDB("SELECT dd.dispense_id, dd.dispense_no, dd.herb_id FROM tcma.dispense d" & _
                                                    " LEFT JOIN tcma.dispense_detail dd ON d.dispense_id = dd.dispense_id AND d.dispense_no = dd.dispense_no" & _
                                                    " WHERE consult_id = '" & sEscapeSQL(sConsultNo) & "'")).DataTable

            For Each drDtl As DataRow In dtDispDtl.Rows
                If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteDispenseDtl(CStr(drDtl("dispense_id")), CStr(drDtl("dispense_no")), CStr(drDtl("herb_id"))), True) = False Then
                    Return False
                End If
            Next
            For Each drList As DataRow In dtDispenseList.Rows
                If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteDispenseList(CStr(drList("dispense_id")), CStr(drList("dispense_no"))), True) = False Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes dispense headers and then every detail row through dbSave. With pdvDispenseStatus
    ''' supplied and bRollBackStatus False, every header is inserted with the status from column 0
    ''' of the status row at the same position, so that view must list rows in pdvDispList's order
    ''' and have at least as many. Otherwise only headers with detail rows for their dispense_id are
    ''' written, with an empty status. It stops at the first failing statement, and exceptions are
    ''' logged and return False.
    ''' </summary>
    Public Function Full_SaveDispense(ByVal psConsultNo As String, _
                                      ByVal psPatNo As String, _
                                      ByVal psRegNo As String, _
                                      ByVal psStaffName As String, _
                                      ByVal psCMPCode As String, _
                                      ByVal pdvDispList As DataView, _
                                      ByVal pdvDispDetail As DataView, _
                                      ByVal psCreateBy As String, _
                                      ByVal pdtCreateDt As Date, _
                                      ByVal iItemUnit As Integer, _
                                      ByRef dbSave As clsDB, Optional iDispAtSite As Boolean = True, _
                                      Optional pdvDispenseStatus As DataView = Nothing, _
                                      Optional bRollBackStatus As Boolean = False) As Boolean
        Try
            pdvDispList.RowFilter = ""

            'Save Dispense List
            If pdvDispenseStatus IsNot Nothing AndAlso bRollBackStatus = False Then
                For lngCounter As Integer = 0 To pdvDispList.Count - 1
                    Dim status As String = pdvDispenseStatus.Item(lngCounter)(0).ToString
                    If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertDispenseList(psConsultNo, _
                                              psPatNo, _
                                              psRegNo, _
                                              psStaffName, _
                                              psCMPCode, _
                                              pdvDispList, _
                                              lngCounter, _
                                              psCreateBy, _
                                              pdtCreateDt, iDispAtSite, status), True) = False Then
                        Return False
                    End If
                Next
            Else
                For lngCounter As Integer = 0 To pdvDispList.Count - 1
                    ' Matching is on dispense_id only, so a header qualifies when any detail
                    ' shares its id, whatever its dispense_no.
                    If pdvDispDetail.Table.Select("dispense_id = '" & pdvDispList.Item(lngCounter)("dispense_id").ToString & "'").Length > 0 Then
                        If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertDispenseList(psConsultNo, _
                                               psPatNo, _
                                               psRegNo, _
                                               psStaffName, _
                                               psCMPCode, _
                                               pdvDispList, _
                                               lngCounter, _
                                               psCreateBy, _
                                               pdtCreateDt, iDispAtSite, ""), True) = False Then
                            Return False
                        End If
                    End If
                Next

            End If

            'Save Dispense Detail
            pdvDispDetail.RowFilter = ""

            If pdvDispDetail.Count > 0 Then
                For lngCounter As Integer = 0 To pdvDispDetail.Count - 1
                    If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertDispenseDetail(psConsultNo, _
                          psStaffName, _
                          psCMPCode, _
                          pdvDispDetail, _
                          lngCounter, _
                          psCreateBy, _
                          pdtCreateDt), True) = False Then
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    Public Function GetDispenseStatus(ByVal psConsultId As String) As DataView

        Return (New clsDB(clsSQL.frmConsultation_GetDispenseStatus(psConsultId))).DataView
    End Function

    ''' <summary>
    ''' Detail-only half of Full_SaveDispense: clears the filter, inserts every row by index and
    ''' stops at the first failure.
    ''' </summary>
    Public Function SaveDispenseDetail(ByVal psConsultNo As String, _
                                      ByVal psPatNo As String, _
                                      ByVal psRegNo As String, _
                                      ByVal psStaffName As String, _
                                      ByVal psCMPCode As String, _
                                      ByVal pdvDispDetail As DataView, _
                                      ByVal psCreateBy As String, _
                                      ByVal pdtCreateDt As Date, _
                                      ByVal iItemUnit As Integer, _
                                      ByRef dbSave As clsDB) As Boolean
        Try
            pdvDispDetail.RowFilter = ""

            'Save Dispense Detail
            If pdvDispDetail.Count > 0 Then
                Dim lngCounter As Integer
                For lngCounter = 0 To pdvDispDetail.Count - 1
                    If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertDispenseDetail(psConsultNo, _
                          psStaffName, _
                          psCMPCode, _
                          pdvDispDetail, _
                          lngCounter, _
                          psCreateBy, _
                          pdtCreateDt), True) = False Then
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header-only counterpart: inserts every dispense header with the on-site flag True and an
    ''' empty status, without checking for detail rows.
    ''' </summary>
    Public Function SaveDispense(ByVal psConsultNo As String, ByVal psPatNo As String, _
                                       ByVal psRegNo As String, _
                                       ByVal psStaffName As String, _
                                       ByVal psCMPCode As String, _
                                       ByVal pdvDispList As DataView, _
                                       ByVal psCreateBy As String, ByVal pdtCreateDt As Date, _
                                       ByRef dbSave As clsDB) As Boolean
        Try
            'Save Dispense List
            pdvDispList.RowFilter = ""

            For lngCounter As Integer = 0 To pdvDispList.Count - 1
                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertDispenseList(psConsultNo, _
                                     psPatNo, _
                                     psRegNo, _
                                     psStaffName, _
                                     psCMPCode, _
                                     pdvDispList, _
                                     lngCounter, _
                                     psCreateBy, _
                                     pdtCreateDt, True, ""), True) = False Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the item list with the ordering arguments and staff number passed through;
    ''' bActivateOnly defaults to True and is forwarded unchanged.
    ''' </summary>
    Public Function RefreshItemList(ByVal iOrder As Integer, _
                                    ByVal iSequence As Integer, _
                                    ByVal sStaffNo As String, Optional ByVal bActivateOnly As Boolean = True) As clsDB
        db = New clsDB(clsSQL.frmConcultation_RefreshItemDetail(iOrder, iSequence, sStaffNo, bActivateOnly))

        Return db
    End Function

    ''' <summary>
    ''' Builds the unit list for the unit columns. Three fixed rows are each inserted at table
    ''' position 0, so the table begins concentrated gram, gram, qian, followed by the query rows.
    ''' The array holds the msLang column and is both stored in psUnit and returned. There is no
    ''' Try, so a query failure reaches the caller.
    ''' </summary>
    Public Function RefreshColumnUnit(ByRef psUnit() As String) As String()
        Dim dvData As New DataView

        Dim drData As DataRow
        Dim dbData As New clsDB(clsSQL.frmConcultation_GetItemUnit())
        dvData = dbData.DataView
        With dbData.DataSet.Tables(0)
            drData = .NewRow
            drData("herb_pres_unit_tc") = "錢"
            drData("herb_pres_unit_sc") = "钱"
            drData("herb_pres_unit_en") = "qian"
            .Rows.InsertAt(drData, 0)

            drData = .NewRow
            drData("herb_pres_unit_tc") = "克"
            drData("herb_pres_unit_sc") = "克"
            drData("herb_pres_unit_en") = "g"
            .Rows.InsertAt(drData, 0)

            drData = .NewRow
            drData("herb_pres_unit_tc") = "克(濃)"
            drData("herb_pres_unit_sc") = "克(浓)"
            drData("herb_pres_unit_en") = "g(Conc.)"
            .Rows.InsertAt(drData, 0)
        End With

        Dim tempStrArray(-1) As String
        ReDim tempStrArray(dvData.Count - 1)
        For lngCounter As Integer = 0 To dvData.Count - 1
            tempStrArray(lngCounter) = CStr(dvData.Item(lngCounter)("herb_pres_unit_" & msLang))
        Next
        psUnit = tempStrArray
        Return psUnit
    End Function

    ''' <summary>
    ''' Same pattern as RefreshColumnUnit with one fixed brand row placed first, ahead of the
    ''' query's brands, read from the msLang column.
    ''' </summary>
    Public Function RefreshColumnBrand(ByRef psBrand() As String) As String()
        Dim dvData As New DataView

        Dim drData As DataRow
        Dim dbData As New clsDB(clsSQL.frmConcultation_GetItemBrand())
        dvData = dbData.DataView

        With dbData.DataSet.Tables(0)
            drData = .NewRow
            drData("herb_brand_tc") = "農本方"
            drData("herb_brand_sc") = "农本方"
            drData("herb_brand_en") = "Nong's"
            .Rows.InsertAt(drData, 0)

        End With

        Dim tempStrArray(-1) As String
        ReDim tempStrArray(dvData.Count - 1)
        For lngCounter As Integer = 0 To dvData.Count - 1
            tempStrArray(lngCounter) = CStr(dvData.Item(lngCounter)("herb_brand_" & msLang))
        Next

        psBrand = tempStrArray

        Return psBrand
    End Function

    ''' <summary>
    ''' Returns the plain brand query without the fixed row, stored in the shared db field.
    ''' </summary>
    Public Function RefreshItemBrand() As clsDB
        db = New clsDB(clsSQL.frmConcultation_GetItemBrand())

        Return db
    End Function

    ''' <summary>
    ''' Loads function data into the shared db field and returns it.
    ''' </summary>
    Public Function RefreshFunction() As clsDB
        db = New clsDB(clsSQL.frmConcultation_GetFunctionInfo())

        Return db
    End Function

    ''' <summary>
    ''' Loads the combo detail for an item into the shared db field.
    ''' </summary>
    Public Function GetComboDetail(ByVal sItemNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetComboDetail(sItemNo))

        Return db
    End Function

    ''' <summary>
    ''' bType is forwarded to the SQL builder unchanged; the result replaces the shared db field.
    ''' </summary>
    Public Function GetItemCombo(ByVal sItemNo As String, ByVal bType As Boolean) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetItemCombo(sItemNo, bType))

        Return db
    End Function

    ''' <summary>
    ''' Suggests a pack count for prescription sPresID when a packing machine is in use. It works on
    ''' copies of both views and recomputes pres_dispense on the copy. Only when every detail is
    ''' dispensable does it sum the items in concentrated grams, divide by pres_time and
    ''' iMechineGram, round up and write at least 1 into nudPres_pack; otherwise the control keeps
    ''' its value. Nothing is written back to the caller's views, and errors, such as a value above
    ''' the control's Maximum, are logged.
    ''' </summary>
    Public Sub CheckPackValue(ByVal bMechine As Boolean, ByVal iMechineGram As Integer, ByVal sPresID As String, ByVal pdvPresList As DataView, ByVal pdvPresDetail As DataView, ByVal nudPres_pack As NumericUpDown)
        Dim dvPresList As DataView
        Dim dvPresDetail As DataView

        Try

            If Not pdvPresList Is Nothing AndAlso Not pdvPresDetail Is Nothing Then
                If pdvPresList.Count > 0 AndAlso pdvPresDetail.Count > 0 Then
                    dvPresList = New DataView(pdvPresList.ToTable.Copy)
                    dvPresDetail = New DataView(pdvPresDetail.ToTable.Copy)
                    Dim dTotalWeight As Double = 0
                    Dim iTotalGram As Integer = 0

                    dvPresList.RowFilter = " pres_id = '" & sPresID & "'"

                    For index As Integer = 0 To dvPresList.Count - 1
                        ' presDtl_dispense = 0 finds any detail not marked dispensable, and one
                        ' such row sets the whole prescription to 0.
                        dvPresDetail.RowFilter = "pres_id = '" & dvPresList(index)("pres_id") & "' and presDtl_dispense = 0"
                        If dvPresDetail.Count > 0 Then
                            dvPresList(index)("pres_dispense") = 0
                        Else
                            dvPresList(index)("pres_dispense") = 1
                        End If
                    Next

                    For intCounter As Integer = 0 To dvPresList.Count - 1
                        dvPresDetail.RowFilter = "pres_id = '" & dvPresList(intCounter)("pres_id") & "'"

                        If bMechine Then

                            If CBool(dvPresList(intCounter)("pres_dispense")) Then
                                For index As Integer = 0 To dvPresDetail.Count - 1
                                    dTotalWeight += Math.Round(UnitConversion(CDbl(dvPresDetail(index)("presDtl_qty")), _
                                                            CDbl(dvPresDetail(index)("presDtl_ratio")), _
                                                            CStr(dvPresDetail(index)("presDtl_unit_" & msLang)), _
                                                            CStr(IIf(msLang = "tc", "克(濃)", IIf(msLang = "sc", "克(浓)", "g(Conc.)")))), 1)

                                Next

                                ' Example: 36.0 concentrated grams with pres_time 2 on a 6-gram
                                ' machine gives 36 / 2 / 6 = 3 packs; 37.0 gives about 3.08, which
                                ' rounds up to 4.
                                iTotalGram = CInt(Math.Ceiling(dTotalWeight / dvPresList(intCounter)("pres_time") / iMechineGram))

                                If iTotalGram < 1 Then
                                    nudPres_pack.Value = 1
                                Else
                                    nudPres_pack.Value = iTotalGram

                                End If
                            Else
                                nudPres_pack.Value = nudPres_pack.Value
                            End If

                        Else
                            nudPres_pack.Value = nudPres_pack.Value

                        End If

                    Next intCounter
                End If
            End If

        Catch ex As Exception
            EL.errLog(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Totals the visible detail rows into concentrated grams, grams and qian, and writes them to
    ''' the three text boxes with one decimal; the optional count box gets the number of visible
    ''' rows. Rows with presDtl_dispense set are all converted into concentrated grams. Other rows
    ''' are bucketed by their traditional Chinese unit, and rows in any other unit add nothing.
    ''' Returns True on success; after an exception it logs and ends with the default False.
    ''' </summary>
    Public Function CalPresUsage(ByVal pdvPresDetail As DataView, ByRef ptxtNGram As TextBox, ByRef ptxtGram As TextBox, ByRef ptxtQian As TextBox, Optional ByRef ptxtCount As TextBox = Nothing) As Boolean
        Dim bIgnore As Boolean = False

        Try
            Dim dNGram, dGram, dQian As Double
            Dim itemCount As Double
            dNGram = 0
            dGram = 0
            dQian = 0
            itemCount = 0

            itemCount = pdvPresDetail.Count
            For lngCounter As Integer = 0 To pdvPresDetail.Count - 1
                With pdvPresDetail.Item(lngCounter)
                    ' Either branch leaves bIgnore equal to presDtl_dispense as a Boolean.
                    If .Item("presDtl_dispense") = 1 Then
                        bIgnore = CBool(.Item("presDtl_dispense"))
                    Else
                        bIgnore = Convert.ToBoolean(.Item("presDtl_dispense"))
                    End If

                    If bIgnore = True Then
                        ' Example: 9 g of an item with ratio 3 adds 3.0 to the concentrated total.
                        dNGram += UnitConversion(CDbl(.Item("presDtl_qty")), CDbl(.Item("presDtl_ratio")), _
                             CStr(.Item("presDtl_unit_" & msLang)), _
                             CStr(IIf(msLang = "tc", "克(濃)", IIf(msLang = "sc", "克(浓)", "g(Conc.)"))))
                    Else
                        If .Item("presDtl_unit_tc").ToString = "克(濃)" Then
                            dNGram += UnitConversion(CDbl(.Item("presDtl_qty")), CDbl(.Item("presDtl_ratio")), _
                                CStr(.Item("presDtl_unit_" & msLang)), _
                                CStr(IIf(msLang = "tc", "克(濃)", IIf(msLang = "sc", "克(浓)", "g(Conc.)"))))
                        ElseIf .Item("presDtl_unit_tc").ToString = "克" Then
                            dGram += UnitConversion(CDbl(.Item("presDtl_qty")), CDbl(.Item("presDtl_ratio")), _
                                CStr(.Item("presDtl_unit_" & msLang)), _
                                CStr(IIf(msLang = "tc", "克", IIf(msLang = "sc", "克", "g"))))
                        ElseIf .Item("presDtl_unit_tc").ToString = "錢" Then
                            dQian += UnitConversion(CDbl(.Item("presDtl_qty")), CDbl(.Item("presDtl_ratio")), _
                                CStr(.Item("presDtl_unit_" & msLang)), _
                                CStr(IIf(msLang = "tc", "錢", IIf(msLang = "sc", "钱", "qian"))))
                        End If
                    End If
                End With
            Next lngCounter

            ptxtNGram.Text = Format(dNGram, "####0.0")
            ptxtGram.Text = Format(dGram, "####0.0")
            ptxtQian.Text = Format(dQian, "####0.0")
            If Not ptxtCount Is Nothing Then
                ptxtCount.Text = Format(itemCount, "####0")
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Warns when a detail quantity, converted into the item's prescribing unit, exceeds the item's
    ''' herb_safe_val. Items whose herb_safe_val is 0 have no limit, and detail rows whose herb is
    ''' not found exactly once are skipped. Warnings are grouped per prescription and the user
    ''' decides with a Yes/No box: Yes, or no warning at all, returns True and No returns False. An
    ''' exception is logged and returns True, so it does not stop the caller.
    ''' </summary>
    Public Function CheckSafeLV(ByVal pdtPresList As DataTable, ByVal pdtPresDtl As DataTable, ByVal pdtItemList As DataTable) As Boolean
        Try
            Dim sItemWarning As String = ""
            Dim sErrPresWarning As String = ""
            For Each drPresList As DataRow In pdtPresList.Rows
                If drPresList.RowState <> DataRowState.Deleted Then
                    sItemWarning = ""
                    For Each drPresDtl As DataRow In pdtPresDtl.Select("pres_id = '" & drPresList("pres_id").ToString & "'")
                        If pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'").Length = 1 Then
                            'get dispense settings
                            Dim dPresDtlQty As Double = CDbl(drPresDtl("presDtl_qty"))
                            Dim sPresDtlUnit As String = CStr(drPresDtl("presDtl_unit_" & msLang))
                            Dim dItemRatio As Double = CDbl(pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_ratio"))
                            Dim sItemUnit As String = CStr(pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_pres_unit_" & msLang))
                            Dim dItemSfLv As Double = CDbl(pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_safe_val"))

                            If dItemSfLv = 0 Then
                                Continue For
                            End If

                            ' The conversion uses both tables' unit names in the current language.
                            dPresDtlQty = CDbl(UnitConversion(dPresDtlQty, dItemRatio, sPresDtlUnit, sItemUnit))

                            ' The detail row's own quantity is compared, not multiplied by
                            ' pres_day. Example: 12 qian for an item kept in grams becomes 36.0 g,
                            ' which exceeds a limit of 30.
                            If dPresDtlQty > dItemSfLv Then
                                ' English names come from the py column here.
                                sItemWarning += pdtItemList.Select("herb_id = '" & drPresDtl("herb_id").ToString & "'")(0)("herb_name_" & msLang & If(msLang = "en", "_py", "")) & vbCrLf
                            End If
                        End If

                    Next

                    If sItemWarning.Length > 0 Then
                        Select Case msLang
                            Case "sc"
                                ' Numbers come from the row's position in pdtPresList.Rows plus 1,
                                ' so deleted rows still take up a number.
                                sErrPresWarning += "处方 " & pdtPresList.Rows.IndexOf(drPresList) + 1 & vbCrLf & sItemWarning
                            Case "en"
                                sErrPresWarning += "Prescription " & pdtPresList.Rows.IndexOf(drPresList) + 1 & vbCrLf & sItemWarning
                            Case Else
                                sErrPresWarning += "處方 " & pdtPresList.Rows.IndexOf(drPresList) + 1 & vbCrLf & sItemWarning
                        End Select
                    End If
                End If
            Next

            If sErrPresWarning.Length > 0 Then
                Dim MsgContent As String = ""
                Dim MsgTitle As String = ""
                Select Case msLang
                    Case "sc"
                        MsgContent = "以下药物的使用量大於安全量, 是否继续?" + vbCrLf + sErrPresWarning
                        MsgTitle = "提示"
                    Case "en"
                        MsgContent = "These item(s) have quantities that are higher than safty level, proceed?" + vbCrLf + sErrPresWarning
                        MsgTitle = "Information"
                    Case Else
                        MsgContent = "以下藥物的使用量大於安全量, 是否繼續?" + vbCrLf + sErrPresWarning
                        MsgTitle = "提示"
                End Select

                If MsgBox(MsgContent, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical, MsgTitle) = MsgBoxResult.Yes Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Converts a quantity between gram, qian and concentrated gram, recognising only the unit
    ''' names of the current language. One qian counts as 3 grams and one concentrated gram as
    ''' pdRatio grams; each converted result is rounded to one decimal through Format and CDbl.
    ''' Same-unit and unrecognised pairs return the quantity unchanged, so a tc unit name passed
    ''' while msLang is en is not converted. With no As clause the return type is Object holding a
    ''' Double, which is why callers wrap it in CDbl or rely on late binding.
    ''' </summary>
    Public Function UnitConversion(ByVal pdQTY As Double, ByVal pdRatio As Double, ByVal psFrom As String, ByVal psTo As String)
        Dim dQty As Double = 0
        Dim strGram, strConGram, strQian As String
        Select Case msLang
            Case "tc"
                strGram = "克"
                strConGram = "克(濃)"
                strQian = "錢"
            Case "sc"
                strGram = "克"
                strConGram = "克(浓)"
                strQian = "钱"
            Case "en"
                strGram = "g"
                strConGram = "g(Conc.)"
                strQian = "qian"
            Case Else
                strGram = "克"
                strConGram = "克(濃)"
                strQian = "錢"
        End Select
        Select Case psFrom
            Case strGram
                Select Case psTo
                    Case strConGram
                        ' Example: 10 g with ratio 4 gives 2.5 concentrated grams, and 10 g to
                        ' qian gives 3.3.
                        dQty = CDbl(Format(pdQTY / pdRatio, "0.0"))
                    Case strQian
                        dQty = CDbl(Format(pdQTY / 3, "0.0"))
                    Case Else
                        dQty = pdQTY
                End Select
            Case strConGram
                Select Case psTo
                    Case strGram
                        ' Example: 2 concentrated grams with ratio 5 give 10.0 g, or 2 / 3 × 5 =
                        ' 3.3 qian.
                        dQty = CDbl(Format(pdQTY * pdRatio, "0.0"))
                    Case strQian
                        dQty = CDbl(Format(pdQTY / 3 * pdRatio, "0.0"))
                    Case Else
                        dQty = pdQTY
                End Select
            Case strQian
                Select Case psTo
                    Case strConGram
                        ' Example: 6 qian with ratio 3 give 6.0 concentrated grams, or 18.0 g.
                        dQty = CDbl(Format(pdQTY * 3 / pdRatio, "0.0"))
                    Case strGram
                        dQty = CDbl(Format(pdQTY * 3, "0.0"))
                    Case Else
                        dQty = pdQTY
                End Select
            Case Else
                dQty = pdQTY
        End Select

        Return dQty
    End Function

    ''' <summary>
    ''' Runs one stock-recovery statement per row of dtRevertHerb using its herb_id and dispense_qty
    ''' columns, and stops at the first failure.
    ''' </summary>
    Public Function RevertHerb(ByVal dtRevertHerb As DataTable, ByVal pdbSave As clsDB) As Boolean
        Try
            For iLoop As Integer = 0 To dtRevertHerb.Rows.Count - 1
                If Not pdbSave.bExNonQuery(clsSQL.frmConsultation_recoverHerbStk(CStr(dtRevertHerb.Rows(iLoop)("herb_id")), CDbl(dtRevertHerb.Rows(iLoop)("dispense_qty"))), True) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the read fails, so callers must test for it.
    ''' </summary>
    Public Function GetStkAdj() As DataTable
        Try
            Return (New clsDB(clsSQL.frmConsultation_GetStkAdj)).DataTable
        Catch ex As Exception
            EL.errLog(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as GetStkAdj for the adjustment detail rows.
    ''' </summary>
    Public Function GetStkAdjDtl() As DataTable
        Try
            Return (New clsDB(clsSQL.frmConsultation_GetStkAdjDtl)).DataTable
        Catch ex As Exception
            EL.errLog(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the stock adjustment header and then one statement per detail row. Details are
    ''' written only after the header succeeds, and only when the header table has rows, so an empty
    ''' header table returns True with nothing written. There is no Try, so exceptions from the SQL
    ''' builder or dbSave reach the caller.
    ''' </summary>
    Public Function SaveStkAdj(ByVal psStaff_id As String, ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, ByVal pdtStkAdj As DataTable, ByVal pdtStkAdjDtl As DataTable, ByVal pdbsave As clsDB) As Boolean
        If pdtStkAdj.Rows.Count > 0 Then
            If Not pdbsave.bExNonQuery(clsSQL.frmConsultation_InsertStkAdj(psStaff_id, psStaffName_tc, psStaffName_sc, psStaffName_en, pdtStkAdj), True) Then
                Return False
            Else
                If pdtStkAdjDtl.Rows.Count > 0 Then
                    For iLoop As Integer = 0 To pdtStkAdjDtl.Rows.Count - 1
                        If Not pdbsave.bExNonQuery(clsSQL.frmConsultation_InsertStkAdjDtl(psStaffName_tc, pdtStkAdjDtl.Rows(iLoop)), True) Then
                            Return False
                        End If
                    Next
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns the prescription list and detail tables into dispense list and detail rows in the
    ''' caller's dispense views, clearing those views first. With pbMechine on, a prescription whose
    ''' pres_dispense is 1 is split into batches of at most piMechinePack units that share one
    ''' dispense id; other prescriptions give one dispense numbered 1. Every new detail is pending
    ''' with a dispensed quantity of 0. bValidatePresDispDetail checks the result, and the whole
    ''' build is repeated when the counts disagree.
    ''' </summary>
    Public Function SeparateToDisp(ByVal dvPresList As DataView, _
                                   ByVal dvPresDetail As DataView, _
                                   ByRef pdvDispList As DataView, _
                                   ByRef pdvDispDetail As DataView, _
                                   ByVal psDispUnit As String, _
                                   ByVal pbMechine As Boolean, _
                                   ByVal piMechinePack As Integer, _
                                   ByVal piMechineGram As Integer, _
                                   ByVal psConsultNo As String, _
                                   ByVal psRegNo As String, _
                                   ByVal psPatNo As String, _
                                   ByVal pdtItemList As DataTable) As Boolean
        Dim dtPresList As DataTable
        Dim dtPresDetail As DataTable
        Dim dDispDtlQty As Double = 0
        Dim dDispConQty As Double = 0
        Dim sUnit_tc As String = ""
        Dim sUnit_sc As String = ""
        Dim sUnit_en As String = ""
        Dim dMNQtyAmt As Double = 0
        Dim dMPackAmt As Double = 0
        Dim dMGramAmt As Double = 0
        Dim dMDispAmt As Double = 0
        Dim dMTotalAmt As Double = 0
        Dim dQty As Double = 0
        Dim iMAmount As Integer = 0
        Dim sMDispID As String = ""
        Dim iAmt As Integer = 0

        Dim validate As Integer = 0
        ' Each pass rebuilds from scratch: the first six failed checks are retried, and a seventh
        ' failure shows a message and returns False.
        Do
            ' A new BindingContext per pass supplies the CurrencyManagers whose AddNew and
            ' Position are used to append rows to the dispense views.
            Dim bm As New BindingContext
            dtPresList = dvPresList.Table
            dtPresDetail = dvPresDetail.Table

            ' AcceptChanges after Clear leaves the dispense tables empty with no pending
            ' deletions, so later saves see only the rows built in this pass.
            pdvDispList.Table.Clear()
            pdvDispDetail.Table.Clear()
            pdvDispList.Table.AcceptChanges()
            pdvDispDetail.Table.AcceptChanges()

            For Each drPresList As DataRow In dtPresList.Rows
                If drPresList.RowState <> DataRowState.Deleted Then
                    'Packing machine
                    If pbMechine AndAlso drPresList("pres_dispense") = 1 Then
                        dMNQtyAmt = 0

                        For Each drMPresDtl As DataRow In dtPresDetail.Select("pres_id = '" & drPresList("pres_id") & "'")
                            If drMPresDtl.RowState <> DataRowState.Deleted Then
                                ' Sums one day's items in concentrated grams, each rounded to one
                                ' decimal, before scaling by pres_day below.
                                dMNQtyAmt += Math.Round(UnitConversion(CDbl(drMPresDtl("presDtl_qty")), _
                                                               CDbl(drMPresDtl("presDtl_ratio")), _
                                                               CStr(drMPresDtl("presDtl_unit_" & msLang)), _
                                                               CStr(IIf(msLang = "tc", "克(濃)", IIf(msLang = "sc", "克(浓)", "g(Conc.)")))), 1)
                            End If
                        Next
                        ' Example: 24 concentrated grams a day for 5 days is 120. With pres_time 2
                        ' that is 10 packs of 12 g, and a 5-gram machine needs ceiling(2.4) = 3
                        ' units per pack, 30 in all. With piMechinePack 8 that makes 4 batches.
                        dMNQtyAmt = dMNQtyAmt * drPresList("pres_day")
                        dMPackAmt = drPresList("pres_day") * drPresList("pres_time")
                        dMGramAmt = dMNQtyAmt / dMPackAmt
                        dMDispAmt = Math.Ceiling(dMGramAmt / piMechineGram)
                        dMTotalAmt = dMDispAmt * dMPackAmt

                        iAmt = 0
                        ' Mod works on the Double here: 30 Mod 8 = 6, so iAmt = floor(3.75) + 1 =
                        ' 4, while an exact multiple gives the plain quotient.
                        If dMTotalAmt Mod piMechinePack > 0 Then
                            iAmt = CInt(Math.Floor(dMTotalAmt / piMechinePack) + 1)
                        Else
                            iAmt = CInt(dMTotalAmt / piMechinePack)
                        End If

                        For iCount As Integer = 0 To iAmt - 1
                            dQty = 0

                            ' Every batch holds piMechinePack except the last, which holds the
                            ' remainder: for 30 and 8 the batches are 8, 8, 8 and 8 - (32 - 30) =
                            ' 6.
                            If dMTotalAmt - (piMechinePack * (iCount + 1)) > 0 Then
                                dQty = piMechinePack
                            Else
                                dQty = piMechinePack - ((piMechinePack * (iCount + 1)) - dMTotalAmt)
                            End If

                            ' The dispense id is the pres_id up to its last -P, then the four
                            ' characters starting there with -P replaced by -D, so X-P01 becomes
                            ' X-D01. The id must contain -P followed by at least two characters or
                            ' Substring throws, and anything after those four characters is
                            ' dropped.
                            sMDispID = drPresList("pres_id").ToString.Substring(0, drPresList("pres_id").ToString.LastIndexOf("-P")) & _
                                        drPresList("pres_id").ToString.Substring(drPresList("pres_id").ToString.LastIndexOf("-P"), 4).Replace("-P", "-D")

                            ' AddNew moves the CurrencyManager position to the new row, so the
                            ' With block fills that row and EndCurrentEdit commits it.
                            bm.Item(pdvDispList).AddNew()
                            With pdvDispList.Item(bm.Item(pdvDispList).Position)
                                .Item("dispense_id") = sMDispID
                                .Item("consult_id") = psConsultNo
                                .Item("pres_id") = drPresList("pres_id")
                                .Item("reg_id") = psRegNo
                                .Item("pat_id") = psPatNo
                                ' All batches share sMDispID and are told apart by dispense_no 1,
                                ' 2, 3 and so on, which is why the validation matches details on
                                ' both columns.
                                .Item("dispense_no") = iCount + 1
                                .Item("regStatus_id") = 7
                                .Item("dispense_staff_tc") = ""
                                .Item("dispense_staff_sc") = ""
                                .Item("dispense_staff_en") = ""
                                .Item("dispense_total_pack") = dQty
                                .Item("dispense_use") = drPresList("pres_use")
                                .Item("dispense_no_of_day") = drPresList("pres_day")
                                .Item("dispense_no_of_time") = drPresList("pres_time")
                                .Item("dispense_no_of_pack") = drPresList("pres_pack")
                                .Item("dispense_pack_unit_tc") = drPresList("pres_pack_unit_tc")
                                .Item("dispense_pack_unit_sc") = drPresList("pres_pack_unit_sc")
                                .Item("dispense_pack_unit_en") = drPresList("pres_pack_unit_en")
                                .Item("dispense_usage") = drPresList("pres_usage")
                                .Item("dispense_caution") = drPresList("pres_caution")
                                .Item("dispense_remark") = drPresList("pres_remark")

                                .Item("disp_at_site") = drPresList("disp_at_site")
                            End With
                            bm.Item(pdvDispList).EndCurrentEdit()


                            For Each drMPresDtl As DataRow In dtPresDetail.Select("pres_id = '" & drPresList("pres_id") & "'")
                                If drMPresDtl.RowState <> DataRowState.Deleted Then
                                    bm.Item(pdvDispDetail).AddNew()
                                    With pdvDispDetail.Item(bm.Item(pdvDispDetail).Position)
                                        .Item("dispense_id") = sMDispID
                                        .Item("dispense_no") = iCount + 1
                                        .Item("herb_id") = drMPresDtl("herb_id")

                                        .Item("dispenseDtl_name_tc") = drMPresDtl("presDtl_name_tc")
                                        .Item("dispenseDtl_name_sc") = drMPresDtl("presDtl_name_sc")
                                        .Item("dispenseDtl_name_en_lt") = drMPresDtl("presDtl_name_en_lt")
                                        .Item("dispenseDtl_name_en_py") = drMPresDtl("presDtl_name_en_py")
                                        .Item("dispenseDtl_brand_tc") = drMPresDtl("presDtl_brand_tc")
                                        .Item("dispenseDtl_brand_sc") = drMPresDtl("presDtl_brand_sc")
                                        .Item("dispenseDtl_brand_en") = drMPresDtl("presDtl_brand_en")
                                        ' Combo is stored as 0 for the single marker in any of the
                                        ' three languages and as 1 for any other value.
                                        .Item("dispenseDtl_combo") = IIf(drMPresDtl("presDtl_combo") = "單" Or drMPresDtl("presDtl_combo") = "单" Or drMPresDtl("presDtl_combo") = "Single", 0, 1)

                                        dDispDtlQty = 0
                                        dDispConQty = 0
                                        sUnit_tc = ""
                                        sUnit_sc = ""
                                        sUnit_en = ""
                                        dDispDtlQty = UnitConversion(CDbl(drMPresDtl("presDtl_qty")), CDbl(drMPresDtl("presDtl_ratio")), _
                                                              CStr(drMPresDtl("presDtl_unit_" & msLang)), _
                                                              CStr(IIf(msLang = "tc", "克(濃)", IIf(msLang = "sc", "克(浓)", "g(Conc.)"))))

                                        sUnit_tc = "克(濃)"
                                        sUnit_sc = "克(浓)"
                                        sUnit_en = "g(Conc.)"

                                        ' Each batch gets the item's share in proportion to its
                                        ' units. 6 concentrated grams a day for 5 days is 30, so a
                                        ' batch of 8 out of 30 units gets 8.0 and the final batch
                                        ' of 6 gets 6.0, and the batches add back to 30.
                                        dDispConQty = CDbl(dDispDtlQty * drPresList("pres_day") * dQty / dMTotalAmt)
                                        .Item("dispenseDtl_pres_qty") = dDispConQty
                                        .Item("dispenseDtl_dispense_qty") = 0
                                        .Item("dispenseDtl_unit_tc") = sUnit_tc
                                        .Item("dispenseDtl_unit_sc") = sUnit_sc
                                        .Item("dispenseDtl_unit_en") = sUnit_en
                                        .Item("dispenseDtl_status_tc") = "未調配"
                                        .Item("dispenseDtl_status_sc") = "未调配"
                                        .Item("dispenseDtl_status_en") = "Pending"
                                        .Item("dispenseDtl_remark") = drMPresDtl("presDtl_remark")
                                    End With
                                    bm.Item(pdvDispDetail).EndCurrentEdit()
                                End If
                            Next drMPresDtl

                        Next iCount

                    End If

                    ' The Rows.Count test covers the whole detail table, not this prescription, so
                    ' a prescription with no items still gets a header here; the validation then
                    ' sees zero details on both sides and passes.
                    If dtPresDetail.Rows.Count > 0 AndAlso (Not pbMechine Or (pbMechine AndAlso drPresList("pres_dispense") = 0)) Then
                        iMAmount = 1
                        sMDispID = drPresList("pres_id").ToString.Substring(0, drPresList("pres_id").ToString.LastIndexOf("-P")) & _
                                    drPresList("pres_id").ToString.Substring(drPresList("pres_id").ToString.LastIndexOf("-P"), 4).Replace("-P", "-D")

                        For iCount As Integer = 0 To iMAmount - 1
                            bm.Item(pdvDispList).AddNew()
                            With pdvDispList.Item(bm.Item(pdvDispList).Position)
                                .Item("dispense_id") = sMDispID
                                .Item("consult_id") = psConsultNo
                                .Item("pres_id") = drPresList("pres_id")
                                .Item("reg_id") = psRegNo
                                .Item("pat_id") = psPatNo
                                .Item("dispense_no") = 1
                                .Item("regStatus_id") = 7
                                .Item("dispense_staff_tc") = ""
                                .Item("dispense_staff_sc") = ""
                                .Item("dispense_staff_en") = ""
                                ' Total packs are pres_day × pres_time × pres_pack, for example 5
                                ' × 2 × 1 = 10.
                                .Item("dispense_total_pack") = drPresList("pres_day") * drPresList("pres_time") * drPresList("pres_pack")
                                .Item("dispense_use") = drPresList("pres_use")
                                .Item("dispense_no_of_day") = drPresList("pres_day")
                                .Item("dispense_no_of_time") = drPresList("pres_time")
                                .Item("dispense_no_of_pack") = drPresList("pres_pack")
                                .Item("dispense_pack_unit_tc") = drPresList("pres_pack_unit_tc")
                                .Item("dispense_pack_unit_sc") = drPresList("pres_pack_unit_sc")
                                .Item("dispense_pack_unit_en") = drPresList("pres_pack_unit_en")
                                .Item("dispense_usage") = drPresList("pres_usage")
                                .Item("dispense_caution") = drPresList("pres_caution")
                                .Item("dispense_remark") = drPresList("pres_remark")

                                .Item("disp_at_site") = drPresList("disp_at_site")
                            End With
                            bm.Item(pdvDispList).EndCurrentEdit()


                            For Each drMPresDtl As DataRow In dtPresDetail.Select("pres_id = '" & drPresList("pres_id") & "'")
                                If drMPresDtl.RowState <> DataRowState.Deleted Then
                                    bm.Item(pdvDispDetail).AddNew()
                                    With pdvDispDetail.Item(bm.Item(pdvDispDetail).Position)
                                        .Item("dispense_id") = sMDispID
                                        .Item("dispense_no") = 1
                                        .Item("herb_id") = drMPresDtl("herb_id")

                                        .Item("dispenseDtl_name_tc") = drMPresDtl("presDtl_name_tc")
                                        .Item("dispenseDtl_name_sc") = drMPresDtl("presDtl_name_sc")
                                        .Item("dispenseDtl_name_en_lt") = drMPresDtl("presDtl_name_en_lt")
                                        .Item("dispenseDtl_name_en_py") = drMPresDtl("presDtl_name_en_py")
                                        .Item("dispenseDtl_brand_tc") = drMPresDtl("presDtl_brand_tc")
                                        .Item("dispenseDtl_brand_sc") = drMPresDtl("presDtl_brand_sc")
                                        .Item("dispenseDtl_brand_en") = drMPresDtl("presDtl_brand_en")
                                        .Item("dispenseDtl_combo") = IIf(drMPresDtl("presDtl_combo") = "單" Or drMPresDtl("presDtl_combo") = "单" Or drMPresDtl("presDtl_combo") = "Single", 0, 1)

                                        dDispDtlQty = 0
                                        sUnit_tc = ""
                                        sUnit_sc = ""
                                        sUnit_en = ""
                                        ' Non-dispensable items in plain gram or qian follow
                                        ' psDispUnit: 0 keeps the prescribed unit, 1 converts to
                                        ' grams and 2 to qian. psDispUnit is a String compared
                                        ' with numbers by implicit conversion, and any other value
                                        ' leaves the quantity 0 and the units blank from the reset
                                        ' above. Concentrated grams and all other units are kept
                                        ' as prescribed.
                                        If drMPresDtl("presDtl_dispense") = 0 Then
                                            Select Case drMPresDtl("presDtl_unit_" & msLang)
                                                Case "克", "錢", "克", "钱", "g", "qian"
                                                    Select Case psDispUnit
                                                        Case 0
                                                            dDispDtlQty = drMPresDtl("presDtl_qty")
                                                            sUnit_tc = drMPresDtl("presDtl_unit_tc")
                                                            sUnit_sc = drMPresDtl("presDtl_unit_sc")
                                                            sUnit_en = drMPresDtl("presDtl_unit_en")
                                                        Case 1, 2
                                                            If drMPresDtl("presDtl_unit_tc") = "克" Or drMPresDtl("presDtl_unit_tc") = "錢" Or drMPresDtl("presDtl_unit_tc") = "克(濃)" Then
                                                                dDispDtlQty = UnitConversion(CDbl(drMPresDtl("presDtl_qty")), CDbl(drMPresDtl("presDtl_ratio")), _
                                                                                      CStr(drMPresDtl("presDtl_unit_" & msLang)), _
                                                                                      CStr(IIf(msLang = "tc", IIf(psDispUnit = 1, "克", "錢"), IIf(msLang = "sc", IIf(psDispUnit = 1, "克", "钱"), IIf(psDispUnit = 1, "g", "qian")))))

                                                                sUnit_tc = IIf(psDispUnit = 1, "克", "錢")
                                                                sUnit_sc = IIf(psDispUnit = 1, "克", "钱")
                                                                sUnit_en = IIf(psDispUnit = 1, "g", "qian")

                                                            Else
                                                                dDispDtlQty = drMPresDtl("presDtl_qty")
                                                                sUnit_tc = drMPresDtl("presDtl_unit_tc")
                                                                sUnit_sc = drMPresDtl("presDtl_unit_sc")
                                                                sUnit_en = drMPresDtl("presDtl_unit_en")

                                                            End If
                                                    End Select
                                                Case Else
                                                    dDispDtlQty = drMPresDtl("presDtl_qty")
                                                    sUnit_tc = drMPresDtl("presDtl_unit_tc")
                                                    sUnit_sc = drMPresDtl("presDtl_unit_sc")
                                                    sUnit_en = drMPresDtl("presDtl_unit_en")

                                            End Select
                                        Else
                                            ' Dispensable items are converted into the item's
                                            ' prescribing unit from pdtItemList. When the herb is
                                            ' absent, the detail's own units are used and the
                                            ' conversion leaves the quantity unchanged.
                                            Dim sTcUnit As String = ""
                                            Dim sScUnit As String = ""
                                            Dim sEnUnit As String = ""
                                            If pdtItemList.Select("herb_id = '" & drMPresDtl("herb_id") & "'").Length > 0 Then
                                                sTcUnit = pdtItemList.Select("herb_id = '" & drMPresDtl("herb_id") & "'")(0)("herb_pres_unit_tc")
                                                sScUnit = pdtItemList.Select("herb_id = '" & drMPresDtl("herb_id") & "'")(0)("herb_pres_unit_sc")
                                                sEnUnit = pdtItemList.Select("herb_id = '" & drMPresDtl("herb_id") & "'")(0)("herb_pres_unit_en")
                                            Else
                                                sTcUnit = drMPresDtl("presDtl_unit_tc")
                                                sScUnit = drMPresDtl("presDtl_unit_sc")
                                                sEnUnit = drMPresDtl("presDtl_unit_en")
                                            End If
                                            dDispDtlQty = UnitConversion(CDbl(drMPresDtl("presDtl_qty")), CDbl(drMPresDtl("presDtl_ratio")), _
                                                              CStr(drMPresDtl("presDtl_unit_" & msLang)), _
                                                              CStr(If(msLang = "tc", sTcUnit, IIf(msLang = "sc", sScUnit, sEnUnit))))

                                            sUnit_tc = sTcUnit
                                            sUnit_sc = sScUnit
                                            sUnit_en = sEnUnit
                                        End If

                                        ' The stored prescribed quantity covers the whole course:
                                        ' 3 qian a day converted to 9.0 g over 7 days gives 63.0.
                                        Dim dPresCount As Double = dDispDtlQty * drPresList("pres_day")
                                        .Item("dispenseDtl_pres_qty") = dPresCount
                                        .Item("dispenseDtl_dispense_qty") = 0
                                        .Item("dispenseDtl_unit_tc") = sUnit_tc
                                        .Item("dispenseDtl_unit_sc") = sUnit_sc
                                        .Item("dispenseDtl_unit_en") = sUnit_en
                                        .Item("dispenseDtl_status_tc") = "未調配"
                                        .Item("dispenseDtl_status_sc") = "未调配"
                                        .Item("dispenseDtl_status_en") = "Pending"
                                        .Item("dispenseDtl_remark") = drMPresDtl("presDtl_remark")
                                    End With
                                    bm.Item(pdvDispDetail).EndCurrentEdit()
                                End If
                            Next drMPresDtl

                        Next iCount
                    End If

                End If
            Next

            If Not bValidatePresDispDetail(dtPresList, dtPresDetail, pdvDispList.Table, pdvDispDetail.Table) Then
                If validate > 5 Then
                    Dim sMsgTitle As String = ""
                    Dim sMsgContent As String = ""
                    Select Case msLang
                        Case "sc"
                            sMsgTitle = "提示"
                            sMsgContent = "储存处方时发生问题, 请重新储存"
                        Case "en"
                            sMsgTitle = "Information"
                            sMsgContent = "An error occurred when saving prescription, please save again"
                        Case Else
                            sMsgTitle = "提示"
                            sMsgContent = "儲存處方時發生問題, 請重新儲存"
                    End Select
                    ' An information box only offers OK, so this path returns False.
                    If MsgBox(sMsgContent, MsgBoxStyle.Information, sMsgTitle) = MsgBoxResult.Ok Then
                        Return False
                    End If
                    Exit Do
                End If
                validate += 1
            Else
                Exit Do
            End If
        Loop

        Return True
    End Function

    ''' <summary>
    ''' For each non-deleted prescription, every dispense row built for it must have as many detail
    ''' rows as the prescription has current detail rows, matched on both dispense_id and
    ''' dispense_no. Example: 4 items split into 3 batches need 4 detail rows under each of dispense
    ''' numbers 1, 2 and 3. A prescription with no dispense rows is not checked.
    ''' </summary>
    Private Function bValidatePresDispDetail(ByVal dtPresList As DataTable, ByVal dtPresDetail As DataTable, ByVal dtDispList As DataTable, ByVal dtDispDetail As DataTable) As Boolean
        For Each drPresList As DataRow In dtPresList.Rows
            If drPresList.RowState <> DataRowState.Deleted Then
                Dim iPresCount As Integer = 0
                Dim iDispCount As Integer = 0

                iPresCount = dtPresDetail.Select("pres_id = '" & drPresList("pres_id") & "'").Length
                For Each drDispList As DataRow In dtDispList.Select("pres_id = '" & drPresList("pres_id") & "'")
                    ' dispense_no is written as a quoted literal, and the DataTable expression
                    ' converts it to the column's type for the comparison.
                    iDispCount = dtDispDetail.Select("dispense_id = '" & drDispList("dispense_id") & "' AND dispense_no = '" & drDispList("dispense_no") & "'").Length
                    If iPresCount <> iDispCount Then
                        Return False
                    End If
                Next
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Loads the prescription reasons for a consultation into the shared db field.
    ''' </summary>
    Public Function GetPresReason(ByVal psConsultNo As String) As clsDB
        db = New clsDB(clsSQL.GetPresReason(psConsultNo))

        Return db
    End Function

    ''' <summary>
    ''' Loads rule data into the shared db field and returns it.
    ''' </summary>
    Public Function RefreshRuleInfo() As clsDB
        db = New clsDB(clsSQL.RefreshRuleInfo())

        Return db
    End Function

    ''' <summary>
    ''' Loads the listed herbs into the shared db field and returns it.
    ''' </summary>
    Public Function getListedCMPHerb() As clsDB
        db = New clsDB(clsSQL.getListedCMPHerb())

        Return db
    End Function

    ''' <summary>
    ''' Loads mix rule data into the shared db field and returns it.
    ''' </summary>
    Public Function MixRuleInfo() As clsDB
        db = New clsDB(clsSQL.MixRuleInfo())

        Return db
    End Function

    ''' <summary>
    ''' The copy of the reason table only supplies the row count. The statement is built from the
    ''' whole pdvGetPresReason view, with no row index, and runs once per reason row, stopping at
    ''' the first failure.
    ''' </summary>
    Public Function SavePresReason(ByVal psConsultNo As String, ByVal psPatNo As String, _
                                       ByVal psRegNo As String, _
                                       ByVal psStaffName As String, _
                                       ByVal psCMPCode As String, _
                                       ByVal pdvGetPresReason As DataView, _
                                       ByVal psCreateBy As String, ByVal pdtCreateDt As Date, _
                                       ByRef dbSave As clsDB) As Boolean
        Try
            Dim dvTmpReason As New DataView
            dvTmpReason.Table = pdvGetPresReason.Table.Copy

            If dvTmpReason.Table IsNot Nothing Then
                For Index As Integer = 0 To dvTmpReason.Count - 1
                    If dbSave.bExNonQuery(clsSQL.SavePresResson(psConsultNo, _
                                                                psStaffName, _
                                                                psCMPCode, _
                                                                pdvGetPresReason, _
                                                                psCreateBy, _
                                                                pdtCreateDt), True) = False Then
                        Return False
                    End If

                Next Index
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refreshes the stock columns of each detail row in the row's own unit. currentStk_herb_stk is
    ''' converted from the item's prescribing unit, and usable_stk is GetCurrStkRef's stock less
    ''' today's pending, converted the same way. Pending rows are fetched once with fetchCurreStkRef
    ''' and reused for every herb, though each herb still reads its own stock row. Rows whose herb
    ''' is missing from pdtItemList are left as they are.
    ''' </summary>
    Public Function UpdateCurrStk(ByVal pdtPresDtl As DataTable, ByVal pdtItemList As DataTable, ByVal psLocationID As String) As DataView

        Dim dtRefStk As DataTable = fetchCurreStkRef(psLocationID)

        For iRow As Integer = 0 To pdtPresDtl.Rows.Count - 1
            Dim dr As DataRow = pdtPresDtl.Rows(iRow)
            If pdtItemList.Select("herb_id = '" & dr("herb_id") & "'").Length > 0 Then
                If Not Equals(dr("presDtl_unit_tc"), pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_tc")) Then
                    'convert
                    dr("currentStk_herb_stk") = UnitConversion(dr("currentStk_herb_stk"), _
                                                               pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_ratio"), _
                                                               pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_" & msLang), _
                                                               dr("presDtl_unit_" & msLang))
                    dr("usable_stk") = UnitConversion(GetCurrStkRef(dr("herb_id"), psLocationID, dtRefStk), _
                                                              pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_ratio"), _
                                                              pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_" & msLang), _
                                                              dr("presDtl_unit_" & msLang))
                Else
                    dr("currentStk_herb_stk") = UnitConversion(dr("currentStk_herb_stk"), _
                                                               pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_ratio"), _
                                                               pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_" & msLang), _
                                                               dr("presDtl_unit_" & msLang))
                    dr("usable_stk") = UnitConversion(GetCurrStkRef(dr("herb_id"), psLocationID, dtRefStk), _
                                                              pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_ratio"), _
                                                              pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)("herb_pres_unit_" & msLang), _
                                                              dr("presDtl_unit_" & msLang))

                End If
            End If
        Next

        ' AcceptChanges marks the refreshed values as unchanged, and it also commits every other
        ' pending change in pdtPresDtl: added rows become unchanged and deleted rows are removed.
        pdtPresDtl.AcceptChanges()

        Return pdtPresDtl.DefaultView
    End Function

    ''' <summary>
    ''' Converts a stock figure from the item's prescribing unit into psCurrUnit when psCurrUnit
    ''' differs from the item's traditional Chinese unit, and otherwise returns it as is. If the
    ''' herb is not in pdtItemList the function ends without a Return and yields 0.
    ''' </summary>
    Public Function dConvCurrStk(ByVal psHerbID As String, ByVal psCurrUnit As String, ByVal pdCurrStk As Double, ByVal pdtItemList As DataTable) As Double
        If pdtItemList.Select("herb_id = '" & psHerbID & "'").Length > 0 Then
            If Not Equals(psCurrUnit, pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_pres_unit_tc")) Then
                Return UnitConversion(pdCurrStk, _
                                      pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_ratio"), _
                                      pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_pres_unit_" & msLang), _
                                      psCurrUnit)

            Else
                Return pdCurrStk
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns today's still-pending on-site dispense rows at this location, grouped by
    ''' registration, dispense, herb and unit, for GetCurrStkRef to subtract. It uses the same
    ''' registration and quantity rules as ValidateCurrentStock, but filters to the pending status
    ''' in SQL and joins with LEFT JOIN.
    ''' </summary>
    Public Function fetchCurreStkRef(ByVal psLocationID As String) As DataTable
        Dim strSQL As String = ""

        strSQL = "SELECT reg_id FROM registration WHERE YEAR (registration.reg_start_time) = '" & Now.Year & "'"
        strSQL += " AND MONTH (registration.reg_start_time) = '" & Now.Month & "'"
        strSQL += " AND DAY (registration.reg_start_time) = '" & Now.Day & "'"
        strSQL += " AND location_id = '" & sEscapeSQL(psLocationID) & "'"
        Dim dtRegID As DataTable = (New clsDB(strSQL)).DataTable
        Dim arlRegID As New ArrayList
        Dim regID As String = ""

        For Each rw As DataRow In dtRegID.Rows
            arlRegID.Add("'" & rw("reg_id") & "'")
        Next
        If arlRegID.Count > 0 Then
            regID = String.Join(",", arlRegID.ToArray())
        Else
            regID = "''"
        End If
        strSQL = " SELECT"
        strSQL += " dispense.reg_id,"
        strSQL += " dispense.dispense_id,"
        strSQL += " dispense.dispense_no,"
        strSQL += " dispense_detail.herb_id,"
        strSQL += " dispense_detail.dispenseDtl_status_tc,"
        strSQL += " Sum(IF(dispense_detail.dispenseDtl_dispense_qty = 0,dispense_detail.dispenseDtl_pres_qty,dispense_detail.dispenseDtl_dispense_qty)) AS presDtl_qty,"
        strSQL += " herb.herb_ratio,"
        strSQL += " dispense_detail.dispenseDtl_unit_tc,"
        strSQL += " dispense_detail.dispenseDtl_unit_sc,"
        strSQL += " dispense_detail.dispenseDtl_unit_en,"
        strSQL += " herb.herb_pres_unit_tc,"
        strSQL += " herb.herb_pres_unit_sc,"
        strSQL += " herb.herb_pres_unit_en"
        strSQL += " FROM dispense "
        strSQL += " LEFT JOIN dispense_detail ON dispense.dispense_id = dispense_detail.dispense_id AND dispense.dispense_no = dispense_detail.dispense_no"
        strSQL += " LEFT JOIN herb ON dispense_detail.herb_id = herb.herb_id"
        strSQL += " WHERE dispense.reg_id IN (" & regID & ")"
        strSQL += " AND dispense_detail.location_id = '" & sEscapeSQL(psLocationID) & "'"
        strSQL += " AND dispense.disp_at_site = '1' "
        strSQL += " AND dispenseDtl_status_tc = '未調配'  "
        strSQL += " GROUP BY"
        strSQL += " reg_id,"
        strSQL += " dispense_id,"
        strSQL += " dispense_no,"
        strSQL += " herb_id,"
        strSQL += " dispenseDtl_unit_tc,"
        strSQL += " herb_pres_unit_tc"

        Return (New clsDB(strSQL)).DataTable

    End Function

    ''' <summary>
    ''' Usable stock = current stock minus today's pending quantities, converted to the herb's
    ''' prescribing unit using the unit names in the current language. Stock 100 with 30 pending gives
    ''' 70. A herb with no stock row starts from 0 and can go negative. pdtRefStk lets a caller
    ''' reuse one fetch across many herbs.
    ''' </summary>
    Public Function GetCurrStkRef(ByVal psHerbID As String, ByVal psLocationID As String, Optional ByVal pdtRefStk As DataTable = Nothing) As Double
        Dim strSQL As String = ""
        Dim dPending As Double = 0
        Dim dCurrentStk As Double = 0
        Dim dtRefStk As DataTable = Nothing
        Dim dtRegID As DataTable
        ' Without a supplied table, this call runs the same pending query as fetchCurreStkRef,
        ' making three queries per call; passing pdtRefStk saves two of them.
        If pdtRefStk Is Nothing Then
            strSQL = "SELECT reg_id FROM registration WHERE YEAR (registration.reg_start_time) = '" & Now.Year & "'"
            strSQL += " AND MONTH (registration.reg_start_time) = '" & Now.Month & "'"
            strSQL += " AND DAY (registration.reg_start_time) = '" & Now.Day & "'"
            strSQL += " AND location_id = '" & sEscapeSQL(psLocationID) & "'"
            dtRegID = (New clsDB(strSQL)).DataTable

            Dim arlRegID As New ArrayList
            Dim regID As String = ""
            For Each row As DataRow In dtRegID.Rows
                arlRegID.Add("'" & row("reg_id") & "'")
            Next

            If arlRegID.Count > 0 Then
                regID = String.Join(",", arlRegID.ToArray())
            Else
                regID = "''"
            End If

            strSQL = " SELECT"
            strSQL += " dispense.reg_id,"
            strSQL += " dispense.dispense_id,"
            strSQL += " dispense.dispense_no,"
            strSQL += " dispense_detail.herb_id,"
            strSQL += " dispense_detail.dispenseDtl_status_tc,"
            strSQL += " Sum(IF(dispense_detail.dispenseDtl_dispense_qty = 0,dispense_detail.dispenseDtl_pres_qty,dispense_detail.dispenseDtl_dispense_qty)) AS presDtl_qty,"
            strSQL += " herb.herb_ratio,"
            strSQL += " dispense_detail.dispenseDtl_unit_tc,"
            strSQL += " dispense_detail.dispenseDtl_unit_sc,"
            strSQL += " dispense_detail.dispenseDtl_unit_en,"
            strSQL += " herb.herb_pres_unit_tc,"
            strSQL += " herb.herb_pres_unit_sc,"
            strSQL += " herb.herb_pres_unit_en"
            strSQL += " FROM dispense "
            strSQL += " LEFT JOIN dispense_detail ON dispense.dispense_id = dispense_detail.dispense_id AND dispense.dispense_no = dispense_detail.dispense_no"
            strSQL += " LEFT JOIN herb ON dispense_detail.herb_id = herb.herb_id"
            strSQL += " WHERE dispense.reg_id IN (" & regID & ")"
            strSQL += " AND dispense_detail.location_id = '" & sEscapeSQL(psLocationID) & "'"
            strSQL += " AND dispense.disp_at_site = '1' "
            strSQL += " AND dispenseDtl_status_tc = '未調配'  "
            strSQL += " GROUP BY"
            strSQL += " reg_id,"
            strSQL += " dispense_id,"
            strSQL += " dispense_no,"
            strSQL += " herb_id,"
            strSQL += " dispenseDtl_unit_tc,"
            strSQL += " herb_pres_unit_tc"

            dtRefStk = (New clsDB(strSQL)).DataTable
        Else
            dtRefStk = pdtRefStk
        End If

        strSQL = "SELECT cs.herb_id, herb_name_tc, herb_name_sc, herb_name_en_py, herb_name_en_lt, " & _
                 " currentStk_herb_stk, 0.0 AS pendingQty, 0.0 as completedQty, 0.0 as presQty " & _
                 " FROM current_stock cs LEFT JOIN herb h ON cs.herb_id = h.herb_id " & _
                 " WHERE cs.location_id = '" & sEscapeSQL(psLocationID) & "'"
        ' The stock query covers only this herb at the location, even when pdtRefStk covers many
        ' herbs.
        strSQL += " AND cs.herb_id = '" & sEscapeSQL(psHerbID) & "'"

        Dim dtStk As DataTable = (New clsDB(strSQL)).DataTable

        If dtStk.Select("herb_id = '" & psHerbID & "'").Length > 0 Then
            dCurrentStk = CDbl(dtStk.Select("herb_id = '" & psHerbID & "'")(0)("currentStk_herb_stk"))
        End If

        ' pdtRefStk is filtered in memory by herb, so one table from fetchCurreStkRef serves any
        ' herb, provided it was fetched for the same location.
        For Each drRefStk As DataRow In dtRefStk.Select("herb_id = '" & psHerbID & "'")
            dPending += UnitConversion(drRefStk("presDtl_qty"), drRefStk("herb_ratio"), drRefStk("dispenseDtl_unit_" & msLang), drRefStk("herb_pres_unit_" & msLang))
        Next

        Return dCurrentStk - dPending

    End Function
End Class
