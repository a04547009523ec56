' Copies a queue status snapshot from a SQL Server stored procedure into the MySQL "status" table.
' Form load and each tick of T1 run Proses. Each pass with at least one row deletes the old rows
' and inserts the new ones. Proses shares the form-level fields ds, MyConMy, i and the command
' objects. GetFieldString turns each cell into text before it is stored.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.DataRow
Imports MySql.Data.MySqlClient
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    Dim MyCon As SqlConnection
    Dim MyConMy As MySqlConnection
    Dim strSql As String
    Dim objDatatable As DataTable
    Dim objReader As SqlDataReader
    Dim objCommand As SqlCommand
    Dim objDataAdapter As SqlDataAdapter

    Dim objReaderMy As MySqlDataReader
    Dim objCommandMy As MySqlCommand
    Dim objDataAdapterMy As MySqlDataAdapter
    ''' <summary>
    ''' Read once when the form is built; if the key is absent, the ToString call throws and the
    ''' form cannot be created.
    ''' </summary>
    Dim strConMy As String = ConfigurationSettings.AppSettings("CSMYSSQL").ToString()

    Dim ds As DataSet
    Dim i As Int32

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        Application.Exit()
    End Sub
    'untuk get string
    Public Function GetFieldString(ByVal sDummy) As String
        Dim sFormatted As String

        If IsDBNull(sDummy) Then
            GetFieldString = ""
        ElseIf IsDate(sDummy) Then
            sFormatted = Format(sDummy, _
             "dd/MM/yyyy")
            Select Case sFormatted
                Case "dd/MM/yyyy"
                    GetFieldString = sDummy
                Case Else
                    GetFieldString = sFormatted
            End Select
        Else
            GetFieldString = sDummy
        End If

    End Function
    'untuk get number
    Public Function GetFieldNum(ByVal sDummy) As Decimal
        If IsDBNull(sDummy) Then
            GetFieldNum = 0
        Else
            GetFieldNum = sDummy
        End If

    End Function
    Sub Proses()
        Try
            ' Stopping the timer keeps ticks from starting a second pass while this one is still
            ' running.
            T1.Enabled = False
            Dim objConn As New ClsConn.ClsConnSQL
            ds = objConn.Spd_Gen("spd_AntLIVE", Nothing)

            ' An empty result skips the update, so the MySQL table keeps the previous snapshot.
            If ds.Tables(0).Rows.Count <> 0 Then

                MyConMy = New MySqlConnection(strConMy)
                MyConMy.Open()
                ' One transaction, so a pass that fails partway leaves the old rows in place.
                Dim trans As MySqlTransaction = MyConMy.BeginTransaction()
                'buang data lama
                strSql = "delete from status"
                objCommandMy = New MySqlCommand(strSql, MyConMy)
                objCommandMy.ExecuteNonQuery()
                'add data
                Dim iCol As Integer
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    strSql = "insert into status(namapoli,namadokter,totalantrean,sisaantrean, antreanpanggil, sisakuotajkn, kuotajkn, sisakuotanonjkn, kuotanonjkn, keterangan)values(?p0,?p1,?p2,?p3,?p4,?p5,?p6,?p7,?p8,?p9)"
                    objCommandMy = New MySqlCommand(strSql, MyConMy)
                    ' Columns are matched by position, so the procedure's first ten columns must
                    ' follow the insert's column order.
                    For iCol = 0 To 9
                        objCommandMy.Parameters.AddWithValue("?p" & iCol, GetFieldString(ds.Tables(0).Rows(i).Item(iCol)))
                    Next
                    objCommandMy.ExecuteNonQuery()
                Next
                trans.Commit()
                MyConMy.Close()
                MyConMy.Dispose()
                MyConMy = Nothing
            End If
            T1.Enabled = True

        Catch ex As Exception
            ' Closing rolls back an unfinished pass and hands the connection back.
            If MyConMy IsNot Nothing Then
                MyConMy.Close()
            End If
            MsgBox(ex.Message)
            T1.Enabled = True
        End Try
    End Sub

    Private Sub T1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles T1.Tick
        Proses()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs a pass at once, so the table fills before the first tick.
        Proses()
    End Sub
End Class
