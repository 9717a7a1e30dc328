Option Explicit On

Imports System.IO
Imports DLL_Prescription

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reloads db/tcma.sql on the server that TCMA_DB names, runs a test's own SQL, and answers a
''' MsgBox the job under test shows.
''' </summary>
Public Module Db

    Public Sub Reload()
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tcma.sql")))
    End Sub

    Public Sub Exec(ByVal psSQL As String)
        Using cn As New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
            cn.Open()
            Call New MySqlCommand(psSQL, cn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(ByVal psSQL As String) As Object
        Using cn As New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
            cn.Open()
            Return New MySqlCommand(psSQL, cn).ExecuteScalar()
        End Using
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
End Module
