Option Explicit On

Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reloads db/tcma.sql on the server that TCMA_DB names, runs a test's own SQL, builds a test's
''' rows, and answers a MsgBox that the job under test shows.
''' </summary>
Public Module Db

    Public Sub Reload()
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tcma.sql")))
    End Sub

    ''' <summary>
    ''' Runs psSQL with pValues as the parameters @p0, @p1, ...
    ''' </summary>
    Public Function Scalar(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As Object
        Using cn As New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
            cn.Open()
            Dim cmd As New MySqlCommand(psSQL, cn)
            For i As Integer = 0 To pValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, pValues(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        Scalar(psSQL, pValues)
    End Sub

    ''' <summary>
    ''' The tc, sc and en names of a tc unit.
    ''' </summary>
    Public Function Units(ByVal psUnitTc As String) As String()
        Select Case psUnitTc
            Case "克(濃)" : Return {"克(濃)", "克(浓)", "g(Conc.)"}
            Case "錢" : Return {"錢", "钱", "qian"}
            Case Else : Return {psUnitTc, psUnitTc, If(psUnitTc = "克", "g", psUnitTc)}
        End Select
    End Function

    ''' <summary>
    ''' A herb named after its id: tc "id甲", sc "id乙", lt "id lt", py "id py".
    ''' </summary>
    Public Sub AddHerb(ByVal psId As String, ByVal psUnitTc As String, ByVal pdRatio As Double, Optional ByVal piType As Integer = 1, _
                       Optional ByVal pdSafe As Double = 0, Optional ByVal piActive As Integer = 1, Optional ByVal psBrand As String = "農本方")
        Dim u() As String = Units(psUnitTc)
        Exec("INSERT INTO herb (herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_brand_tc, herb_brand_sc, herb_brand_en," & _
             " herb_brand_long, herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, herb_type, herb_ratio, herb_safe_val, herb_active)" & _
             " VALUES (@p0, CONCAT(@p0, '甲'), CONCAT(@p0, '乙'), CONCAT(@p0, ' lt'), CONCAT(@p0, ' py'), @p1, @p1, @p1, CONCAT(@p1, ' long')," & _
             " @p2, @p3, @p4, @p5, @p6, @p7, @p8)", psId, psBrand, u(0), u(1), u(2), piType, pdRatio, pdSafe, piActive)
    End Sub

    Public Sub AddStock(ByVal psHerb As String, ByVal psLocation As String, ByVal pdQty As Double)
        Exec("INSERT INTO current_stock (herb_id, location_id, currentStk_herb_stk) VALUES (@p0, @p1, @p2)", psHerb, psLocation, pdQty)
    End Sub

    Public Sub AddReg(ByVal psReg As String, ByVal psLocation As String)
        Exec("INSERT INTO registration (reg_id, location_id, reg_start_time) VALUES (@p0, @p1, NOW())", psReg, psLocation)
    End Sub

    ''' <summary>
    ''' Adds a prescription row to a table that RefreshPresList returned.
    ''' </summary>
    Public Function AddPres(ByVal pdt As DataTable, ByVal psPresId As String, ByVal piDay As Integer, ByVal piTime As Integer, ByVal piPack As Integer, _
                            Optional ByVal piDispense As Integer = 0, Optional ByVal pDispAtSite As Object = 1) As DataRow
        Dim dr As DataRow = pdt.NewRow
        dr("pres_id") = psPresId : dr("pres_day") = piDay : dr("pres_time") = piTime : dr("pres_pack") = piPack
        dr("pres_dispense") = piDispense : dr("pres_use") = 1 : dr("disp_at_site") = pDispAtSite
        dr("pres_pack_unit_tc") = "包" : dr("pres_pack_unit_sc") = "包" : dr("pres_pack_unit_en") = "pack"
        pdt.Rows.Add(dr)
        Return dr
    End Function

    ''' <summary>
    ''' Adds a detail row of herb psHerb to a table that RefreshPresDtl returned.
    ''' </summary>
    Public Function AddDtl(ByVal pdt As DataTable, ByVal psPresId As String, ByVal psHerb As String, ByVal pQty As Object, ByVal psUnitTc As String, _
                           ByVal pdRatio As Double, Optional ByVal piDispense As Integer = 1) As DataRow
        Dim dr As DataRow = pdt.NewRow
        Dim u() As String = Units(psUnitTc)
        dr("pres_id") = psPresId : dr("herb_id") = psHerb : dr("presDtl_qty") = pQty : dr("presDtl_ratio") = pdRatio
        dr("presDtl_name_tc") = psHerb & "甲" : dr("presDtl_name_sc") = psHerb & "乙" : dr("presDtl_name_en_lt") = psHerb & " lt" : dr("presDtl_name_en_py") = psHerb & " py"
        dr("presDtl_brand_tc") = "農本方" : dr("presDtl_brand_sc") = "农本方" : dr("presDtl_brand_en") = "Nong's" : dr("presDtl_combo") = "單"
        dr("presDtl_unit_tc") = u(0) : dr("presDtl_unit_sc") = u(1) : dr("presDtl_unit_en") = u(2)
        dr("presDtl_dispense") = piDispense : dr("presDtl_order") = pdt.Rows.Count + 1 : dr("presDtl_remark") = ""
        pdt.Rows.Add(dr)
        Return dr
    End Function

    ''' <summary>
    ''' Runs pJob while a timer answers each dialog it shows with pResult.
    ''' </summary>
    Public Function Answer(Of T)(ByVal pResult As DialogResult, ByVal pJob As Func(Of T)) As T
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 tmr.Stop()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     frm.DialogResult = pResult
                                 Next
                             End Sub
        tmr.Start()
        Try
            Return pJob()
        Finally
            tmr.Stop()
        End Try
    End Function
    Public Function Col(ByVal pdt As DataTable, ByVal psColumn As String) As String()
        Return pdt.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).Select(Function(r) r(psColumn).ToString).ToArray
    End Function
End Module
