Imports AntrianLive
Imports Xunit

''' <summary>
''' Form1 against the SQL Server stand-in's queue table simrs.antrian_live and the status table.
''' </summary>
Public Class AntrianLiveTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so every test gets its own Form1,
    ''' and Dispose releases it.
    ''' </summary>
    Private ReadOnly form As New Form1

    ''' <summary>
    ''' Empties both tables, then seeds status with one row that no queue row would produce, so each
    ''' test can see whether Proses replaced status or left it alone.
    ''' </summary>
    Public Sub New()
        Db.Query("DELETE FROM simrs.antrian_live")
        Db.Query("DELETE FROM status")
        Db.Query("INSERT INTO status (namapoli, namadokter) VALUES ('POLI LAMA', 'dr. Lama')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Joins each status row's values with "|" in namapoli order, so a whole table compares as one
    ''' string array; DBNull joins as an empty string, which is why null columns show up as empty
    ''' fields between the bars.
    ''' </summary>
    Private Shared Function StatusRows() As String()
        Return Db.Query("SELECT * FROM status ORDER BY namapoli").Rows.Cast(Of DataRow)().
            Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub ProsesCopiesTheQueueIntoStatus()
        ' The two poli names go in as ?p0 and ?p1; the first row's last column is NULL and the
        ' second's is 'Cuti', so the expected strings end in an empty field and in "Cuti".
        Db.Query("INSERT INTO simrs.antrian_live VALUES (?p0, 'dr. A', 20, 5, 'A-7', 3, 15, 1, 5, NULL), (?p1, 'dr. B', 8, 0, 'B-8', 0, 6, 0, 2, 'Cuti')", "POLI ANAK", "POLI GIGI")
        form.Proses()
        ' Only the two queue rows remain and the seeded POLI LAMA row is gone, so Proses replaces
        ' the status rows rather than adding to them.
        Assert.Equal({"POLI ANAK|dr. A|20|5|A-7|3|15|1|5|", "POLI GIGI|dr. B|8|0|B-8|0|6|0|2|Cuti"}, StatusRows())
    End Sub

    <Fact>
    Public Sub EmptyQueueLeavesStatusAsItWas()
        ' With an empty queue the seeded row survives unchanged, so Proses does not clear status
        ' when it has nothing to copy.
        form.Proses()
        Assert.Equal({"POLI LAMA|dr. Lama||||||||"}, StatusRows())
    End Sub

    <Fact>
    Public Sub TutupExitsTheApplication()
        form.Show()
        form.MenuItem1.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub FieldValuesAreConverted()
        Assert.Equal("", form.GetFieldString(DBNull.Value))
        ' A date comes out as day/month/year with the time dropped: 5 January 2025 10:30 gives
        ' "05/01/2025".
        Assert.Equal("05/01/2025", form.GetFieldString(New Date(2025, 1, 5, 10, 30, 0)))
        Assert.Equal("POLI ANAK", form.GetFieldString("POLI ANAK"))
        ' DBNull becomes 0 as a Decimal, while in GetFieldString it becomes an empty string.
        Assert.Equal(0D, form.GetFieldNum(DBNull.Value))
    End Sub
End Class

''' <summary>ClsConn against the SQL Server stand-in.</summary>
Public Class ClsConnTests
    <Fact>
    Public Sub FailingProcedureRaisesTheDatabaseMessage()
        ' Spd_Gen catches nothing, so the error the database raises for a missing procedure
        ' reaches the test with its message intact.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New ClsConn.ClsConnSQL().Spd_Gen("spd_TidakAda", "x"))
        Assert.Contains("spd_TidakAda does not exist", ex.Message)
    End Sub
End Class
