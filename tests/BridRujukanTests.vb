Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Brid_Rujukan_Con
Imports Xunit

''' <summary>
''' FrmBr and the one-shot Module1 against the SQL Server and referral service stand-ins, with
''' the referrals of stubs/referral/rujukan.json.
''' </summary>
Public Class BridRujukanTests
    Implements IDisposable

    Private Const Known As String = "0112R0340125B000123"
    Private Const Unknown As String = "0112R0340125B999999"
    ' Code 200, but the referral has no participant.
    Private Const NoParticipant As String = "0112R0340125B000789"
    ''' <summary>
    ''' The file names are appended to this folder by plain concatenation, so the PATHFILE value
    ''' must end with a separator.
    ''' </summary>
    Private ReadOnly folder As String = ConfigurationManager.AppSettings("PATHFILE")
    Private ReadOnly form As New FrmBr

    ''' <summary>
    ''' Each test starts with no request, result or response file, so output left by an earlier test
    ''' cannot satisfy a later assertion.
    ''' </summary>
    Public Sub New()
        For Each name In {"SEP_RUJUKAN.txt", "SEP_HASILCARI.txt", "SEP_RESPONSE.txt"}
            File.Delete(folder & name)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ' Writes the request file and runs one tick.
    Private Sub Request(ByVal number As String)
        File.WriteAllText(folder & "SEP_RUJUKAN.txt", number)
        form.LoadData()
    End Sub

    Private Function LookUp(ByVal number As String) As String
        Request(number)
        ' The response file is read without checking that it exists, so LookUp only suits cases
        ' where the tick writes a response; TrimEnd drops a trailing line break.
        Return File.ReadAllText(folder & "SEP_RESPONSE.txt").TrimEnd()
    End Function

    <Fact>
    Public Sub KnownReferralIsWrittenAndRequestRemoved()
        Request(Known)

        ' The result is one line of 41 "^"-separated fields: code, message and diagnosis first,
        ' the referral number at index 5, and an ISO date at index 40.
        Dim fields = File.ReadAllText(folder & "SEP_HASILCARI.txt").TrimEnd().Split("^"c)
        Assert.Equal(41, fields.Length)
        Assert.Equal({"200", "OK", "J06.9"}, fields.Take(3).ToArray())
        Assert.Equal(Known, fields(5))
        Assert.Equal("KELAS III", fields(12))
        Assert.Equal("RINA ANGGRAINI", fields(21))
        Assert.Equal("0001234567891", fields(23))
        Assert.Equal("2025-01-13", fields(40))
        ' On success the request file is deleted, so the next tick does not repeat the same
        ' lookup.
        Assert.False(File.Exists(folder & "SEP_RUJUKAN.txt"))
    End Sub

    <Fact>
    Public Sub UnknownReferralIsWrittenWithEmptyFieldsAndRequestRemoved()
        Request(Unknown)
        ' For a 201 reply the line holds only the code and the message, followed by 39 more
        ' separators, which keeps all 41 fields with every one after the message empty; no
        ' response file is written.
        Assert.Equal("201^Data rujukan 0112R0340125B999999 tidak ditemukan" & New String("^"c, 39), File.ReadAllText(folder & "SEP_HASILCARI.txt").TrimEnd())
        Assert.False(File.Exists(folder & "SEP_RUJUKAN.txt"))
        Assert.False(File.Exists(folder & "SEP_RESPONSE.txt"))
    End Sub

    <Fact>
    Public Sub ReplyThatCannotBeReadIsReportedAsFailure()
        ' A 200 reply with no participant cannot be turned into a result, so the failure goes to
        ' SEP_RESPONSE starting with "...^" and no result file appears.
        Assert.StartsWith("...^", LookUp(NoParticipant))
        Assert.False(File.Exists(folder & "SEP_HASILCARI.txt"))
    End Sub

    <Fact>
    Public Sub TutupClosesTheForm()
        form.Show()
        form.TutupToolStripMenuItem.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ParameterRowOrServiceMissingIsReported()
        ' Keeps the current lookup URL so the Finally blocks can restore it for later tests.
        Dim row = Db.Query("SELECT url FROM simrs.sep_param WHERE nama = 'SEP_URLCARIRUJ'")
        Dim url As String = row.Rows(0)(0)
        Try
            ' Renaming the row makes the parameter look missing; the Finally renames it back even
            ' if the assertion fails, because later tests share this table.
            Db.Query("UPDATE simrs.sep_param SET nama = 'SEP_URLCARIRUJ_OFF' WHERE nama = 'SEP_URLCARIRUJ'")
            Assert.Equal("Setting URL dll Belum Di Set..", LookUp(Known))
        Finally
            Db.Query("UPDATE simrs.sep_param SET nama = 'SEP_URLCARIRUJ' WHERE nama = 'SEP_URLCARIRUJ_OFF'")
        End Try
        ' The code of an earlier tick's reply must not stand in for the failure below.
        Request(Unknown)
        ' Removes the result file written by the Unknown tick, so the check at the end sees only
        ' what the failing lookup writes.
        File.Delete(folder & "SEP_HASILCARI.txt")
        Try
            ' Nothing listens on the discard port.
            Db.Query("UPDATE simrs.sep_param SET url = ?p0 WHERE nama = 'SEP_URLCARIRUJ'", New UriBuilder(url) With {.Port = 9}.Uri.ToString())
            ' A connection that cannot be made is also reported with the "...^" prefix.
            Assert.StartsWith("...^", LookUp(Known))
        Finally
            Db.Query("UPDATE simrs.sep_param SET url = ?p0 WHERE nama = 'SEP_URLCARIRUJ'", url)
        End Try
        Assert.False(File.Exists(folder & "SEP_HASILCARI.txt"))
    End Sub

    <Fact>
    Public Sub DecryptWithWrongKeyThrows()
        ' The key text is hashed with SHA-256 into a 32-byte AES key, and the first 16 bytes of
        ' that hash serve as the IV; Aes.Create defaults to CBC with PKCS7 padding, so this builds
        ' the ciphertext Decrypt is expected to accept.
        Dim hash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("21095rsT3stK3y1700000000"))
        Dim aes = System.Security.Cryptography.Aes.Create()
        Dim plain = Encoding.UTF8.GetBytes("isi rujukan")
        Dim cipher = Convert.ToBase64String(aes.CreateEncryptor(hash, hash.Take(16).ToArray()).TransformFinalBlock(plain, 0, plain.Length))

        Assert.Equal("isi rujukan", form.Decrypt("21095rsT3stK3y1700000000", cipher))
        ' The key differs only in its last character, which gives a different hash; with these
        ' fixed inputs, decryption fails the padding check and throws.
        Assert.ThrowsAny(Of CryptographicException)(Function() form.Decrypt("21095rsT3stK3y1700000001", cipher))
    End Sub

    Private Shared Function RunOneShot(ByVal requestNumber As String) As String
        ' Each run gets its own temporary folder so that runs cannot see each other's files; the
        ' folder is left in place for the caller to read.
        Dim work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(work)
        If requestNumber IsNot Nothing Then
            ' On Unix under mono, a backslash is not a separator and "D:" is not a drive, so this
            ' creates a single file inside work whose name is the whole Windows path; a relative
            ' open of that literal path from the working directory lands on this file.
            File.WriteAllText(Path.Combine(work, "D:\xampp\htdocs\dorsadex\api\SEP_RUJUKAN.txt"), requestNumber)
        End If
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BridRujukanOnce.exe")
        ' The exe path is quoted in case it contains spaces; WaitForExit gives the run 60 seconds,
        ' so a hung run fails the test instead of blocking it.
        Using run = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = work, .UseShellExecute = False})
            Assert.True(run.WaitForExit(60000))
        End Using
        Return work
    End Function

    <Fact>
    Public Sub OneShotWritesKnownReferral()
        Dim work = RunOneShot(Known)
        ' The result is written under a different literal name from the request and response
        ' files, so it also lands as one file in the work folder.
        Dim fields = File.ReadAllText(Path.Combine(work, "D:\SEP_HASILCARI.txt")).TrimEnd().Split("^"c)
        Assert.Equal(41, fields.Length)
        Assert.Equal({"200", "OK", "J06.9"}, fields.Take(3).ToArray())
        Assert.Equal(Known, fields(5))
        Assert.Equal("RINA ANGGRAINI", fields(21))
        Assert.Equal("2025-01-13", fields(40))
    End Sub

    <Fact>
    Public Sub OneShotReportsReplyThatCannotBeRead()
        Dim work = RunOneShot(NoParticipant)
        Assert.StartsWith("...^", File.ReadAllText(Path.Combine(work, "D:\xampp\htdocs\dorsadex\api\SEP_RESPONSE.txt")))
        Assert.False(File.Exists(Path.Combine(work, "D:\SEP_HASILCARI.txt")))
    End Sub

    <Fact>
    Public Sub OneShotWithoutRequestFileReportsIt()
        ' Passing Nothing means no request file is written before the run.
        Dim work = RunOneShot(Nothing)
        Assert.Equal("File SEP_RUJUKAN Tidak Ditemukan..", File.ReadAllText(Path.Combine(work, "D:\xampp\htdocs\dorsadex\api\SEP_RESPONSE.txt")).TrimEnd())
        Assert.False(File.Exists(Path.Combine(work, "D:\SEP_HASILCARI.txt")))
    End Sub
End Class
