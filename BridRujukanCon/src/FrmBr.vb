' Polls a folder for a request file holding a number, fetches the matching record from a web
' service and hands the result back as files in that same folder. Each timer tick runs LoadData,
' which follows a fixed order: it reads the request, loads the credentials and URL from the
' database, signs the call with HMAC-SHA256, decrypts and decompresses the reply, writes one
' caret-separated line to SEP_HASILCARI.txt and only then deletes the request. Any failure goes to
' SEP_RESPONSE.txt, and the request file stays in place, so it is tried again on the next tick.
' ServerCode and ServerMessage are shared between the main path and its exception handler.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Text
Imports LZStringCSharp
Imports Newtonsoft.Json
Imports ClsConn


''' <summary>
''' A form whose timer drives the polling; the form itself only offers a menu item to close it.
''' </summary>
Public Class FrmBr
    ''' <summary>
    ''' Set from the reply's metaData and read again in LoadData's Catch block, which uses the code
    ''' to tell where the failure happened.
    ''' </summary>
    Private ServerMessage As String
    Private ServerCode As String
    ''' <summary>
    ''' Read once when the form is created. It is used as a plain prefix with no separator added, so
    ''' it must end with a directory separator; otherwise the file names run into the last folder
    ''' name.
    ''' </summary>
    Dim path As String = ConfigurationSettings.AppSettings("PATHFILE").ToString
    ''' <summary>
    ''' Deleting first and then opening for append means the log only ever holds the latest entry,
    ''' not a history.
    ''' </summary>
    Public Sub BuatLog(ByVal isi As String)
        Dim logPath As String = path + "SEP_RESPONSE.txt"

        If File.Exists(logPath) Then
            File.Delete(logPath)
        End If
        Dim SW As StreamWriter
        SW = New StreamWriter(logPath, True)
        SW.WriteLine(isi)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Every exit path turns Timer1 back on: the two early returns for the request file, the
    ''' missing-settings return, the success path and the handler.
    ''' </summary>
    Public Sub LoadData()
        ' Declared outside the inner Try so its Catch can close a reader that opened but failed
        ' while reading.
        Dim objReader As StreamReader = Nothing
        Try
            Dim objConn As ClsConn.ClsConnSQL

            Dim NoSEP As String

            ' The timer stays off while this run is in progress, so no tick can start another
            ' LoadData over the same files.
            Timer1.Enabled = False
            ' A code from an earlier tick must not stand in for this tick's failure.
            ServerCode = ""
            ServerMessage = ""
            If (File.Exists(path + "SEP_RUJUKAN.txt")) Then
                Try
                    objReader = New StreamReader(path + "SEP_RUJUKAN.txt")
                    NoSEP = objReader.ReadToEnd()
                    objReader.Close()
                Catch ex As Exception
                    If objReader IsNot Nothing Then
                        objReader.Close()
                    End If
                    Timer1.Enabled = True
                    Return
                End Try
            Else
                Timer1.Enabled = True
                Return
            End If

            objConn = New ClsConn.ClsConnSQL
            Dim ConsID As String
            Dim TimeStamp As String
            Dim key As String
            Dim UrlServices As String
            Dim UserKey As String
            Dim ds As DataSet

            ' The procedure is expected to return four result sets holding the consumer id, secret
            ' key, base URL and user key, each in the first cell. Only the first set's row count
            ' is checked; an empty later set throws and lands in the outer handler.
            ds = objConn.Spd_Gen("spd_CekDataSEP_TEMPPARAM", "SEP_URLCARIRUJ")

            If ds.Tables(0).Rows.Count <> 0 Then
                ConsID = GetFieldString(ds.Tables(0).Rows(0)(0))
                key = GetFieldString(ds.Tables(1).Rows(0)(0))
                UrlServices = GetFieldString(ds.Tables(2).Rows(0)(0))
                UserKey = GetFieldString(ds.Tables(3).Rows(0)(0))
            Else
                ConsID = ""
                key = ""
                UrlServices = ""
                UserKey = ""
                ' Returning here skips the deletion at the end, so the same request is retried and
                ' the same log line rewritten on each tick until the settings exist.
                BuatLog("Setting URL dll Belum Di Set..")

                Timer1.Enabled = True

                Return
            End If

            ' Seconds since the Unix epoch in UTC. CInt rounds rather than truncates, so an
            ' elapsed time of 1000.6 seconds gives 1001.
            Dim tStamp = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)
            Dim Timestampnow As Integer = CInt(tStamp.TotalSeconds)
            Dim hashmessage As Byte()

            Dim hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
            ' The signed message is the consumer id, "&" and the timestamp. For example, id 123 at
            ' 1001 signs the text "123&1001", and the Base64 of the 32-byte digest becomes the
            ' X-signature header.
            hashmessage = hmac.ComputeHash(Encoding.UTF8.GetBytes(ConsID & "&" & Timestampnow.ToString))

            Dim signature As String = Convert.ToBase64String(hashmessage)

            ' This one string is sent in the header and reused in the decryption key, so the reply
            ' can only be decrypted with the same timestamp that signed the request.
            TimeStamp = Timestampnow.ToString

            ' The base URL is trimmed and the file text is appended after "/" as-is, so the file must
            ' hold the number alone, with no trailing newline. For example, base X and number 123
            ' give X/123.
            Dim url As String = String.Format(Trim(UrlServices) & "/{0}", NoSEP)

            Dim client As New WebClient()
            client.Headers.Set("X-cons-id", ConsID)
            client.Headers.Set("X-timestamp", TimeStamp)
            client.Headers.Set("X-signature", signature)
            client.Headers.Set("user_key", UserKey)
            ' DownloadString throws on a non-success HTTP status or a network error. ServerCode is
            ' still empty then, so the handler reports the exception text.
            Dim ResponseServer As String = client.DownloadString(New Uri(url))

            Dim json As JObject = JObject.Parse(ResponseServer)
            ' Indexing a missing metaData object yields Nothing, and the next index throws. The
            ' message is assigned before the code, so a reply that fails between them leaves
            ' ServerCode empty.
            ServerMessage = json("metaData")("message")
            ServerCode = json("metaData")("code")
            ' Read for every reply but used only when the code is "200"; other replies may carry
            ' no usable value here.
            Dim HasilEncr As String = json("response")

            ' Only a "200" reply carries an encrypted response to decrypt and parse. If any of
            ' those steps throws, the failure goes to SEP_RESPONSE.txt.
            Dim HasilFIX As JObject = Nothing
            If ServerCode = "200" Then
                ' The decryption key is the three strings joined with no separator. For example,
                ' id "123", key "abc" and timestamp "1001" give "123abc1001".
                Dim Key2 As String = ConsID & key & TimeStamp
                Dim HasilDeclear As String = Decrypt(Key2, HasilEncr)

                ' The decrypted text is LZ-string data in the URI-safe encoding, and decompressing
                ' it yields the JSON document.
                Dim HasilDecompress = LZString.DecompressFromEncodedURIComponent(HasilDeclear)

                HasilFIX = JObject.Parse(HasilDecompress)
            End If

            Dim rujukan_diagnosa_kode As String
            Dim rujukan_diagnosa_nama As String
            Dim rujukan_keluhan As String
            Dim rujukan_no_rujukan As String
            Dim rujukan_peserta_informasi_noSKTM As String
            Dim rujukan_peserta_jenisPeserta_Keterangan As String
            Dim rujukan_peserta_hakKelas_Keterangan As String
            Dim rujukan_peserta_nama As String
            Dim rujukan_peserta_nik As String
            Dim rujukan_peserta_noKartu As String
            Dim rujukan_peserta_mr_noMR As String
            Dim rujukan_peserta_pisa As String
            Dim rujukan_peserta_provUmum_kdProvider As String
            Dim rujukan_peserta_provUmum_nmProvider As String
            Dim rujukan_peserta_sex As String
            Dim rujukan_peserta_statusPeserta_keterangan As String
            Dim rujukan_peserta_tglCetakKartu As String
            Dim rujukan_peserta_tglLahir As String
            Dim rujukan_peserta_tglTAT As String
            Dim rujukan_peserta_tglTMT As String
            Dim rujukan_peserta_umur_umurSaatPelayanan As String
            Dim rujukan_poliRujukan_kode As String
            Dim rujukan_poliRujukan_nama As String
            Dim rujukan_provPerujuk_kode As String
            Dim rujukan_provPerujuk_nama As String
            Dim rujukan_tglKunjungan As String
            Dim rujukan_pelayanan_nama_pelayanan As String
            Dim rujukan_pelayanan_kode_pelayanan As String
            Dim rujukan_peserta_cob_nmAsuransi As String
            Dim rujukan_peserta_cob_noAsuransi As String
            Dim rujukan_peserta_cob_tglTAT As String
            Dim rujukan_peserta_cob_tglTMT As String
            Dim rujukan_peserta_hakKelas_Kode As String
            Dim rujukan_peserta_informasi_dinsos As String
            Dim rujukan_peserta_informasi_prolanisPRB As String
            Dim rujukan_peserta_jenisPeserta_Kode As String
            Dim rujukan_peserta_mr_noTelepon As String
            Dim rujukan_peserta_statusPeserta_kode As String
            Dim rujukan_peserta_umur_umurSekarang As String

            ' Each path walks nested objects under "rujukan". If a middle object is missing, the
            ' lookup yields Nothing and the next index throws, which reaches the handler with code
            ' "200". A null leaf becomes Nothing, and the join below treats it as an empty column.
            If ServerCode = "200" Then
                rujukan_diagnosa_kode = HasilFIX("rujukan")("diagnosa")("kode")
                rujukan_diagnosa_nama = HasilFIX("rujukan")("diagnosa")("nama")
                rujukan_keluhan = HasilFIX("rujukan")("keluhan")
                rujukan_no_rujukan = HasilFIX("rujukan")("noKunjungan")
                rujukan_pelayanan_nama_pelayanan = HasilFIX("rujukan")("pelayanan")("nama")
                rujukan_pelayanan_kode_pelayanan = HasilFIX("rujukan")("pelayanan")("kode")
                rujukan_peserta_cob_nmAsuransi = HasilFIX("rujukan")("peserta")("cob")("nmAsuransi")
                rujukan_peserta_cob_noAsuransi = HasilFIX("rujukan")("peserta")("cob")("noAsuransi")
                rujukan_peserta_cob_tglTAT = HasilFIX("rujukan")("peserta")("cob")("tglTAT")
                rujukan_peserta_cob_tglTMT = HasilFIX("rujukan")("peserta")("cob")("tglTMT")
                rujukan_peserta_hakKelas_Keterangan = HasilFIX("rujukan")("peserta")("hakKelas")("keterangan")
                rujukan_peserta_hakKelas_Kode = HasilFIX("rujukan")("peserta")("hakKelas")("kode")
                rujukan_peserta_informasi_dinsos = HasilFIX("rujukan")("peserta")("informasi")("dinsos")
                rujukan_peserta_informasi_noSKTM = HasilFIX("rujukan")("peserta")("informasi")("noSKTM")
                rujukan_peserta_informasi_prolanisPRB = HasilFIX("rujukan")("peserta")("informasi")("prolanisPRB")
                rujukan_peserta_jenisPeserta_Keterangan = HasilFIX("rujukan")("peserta")("jenisPeserta")("keterangan")
                rujukan_peserta_jenisPeserta_Kode = HasilFIX("rujukan")("peserta")("jenisPeserta")("kode")
                rujukan_peserta_mr_noMR = HasilFIX("rujukan")("peserta")("mr")("noMR")
                rujukan_peserta_mr_noTelepon = HasilFIX("rujukan")("peserta")("mr")("noTelepon")
                rujukan_peserta_nama = HasilFIX("rujukan")("peserta")("nama")
                rujukan_peserta_nik = HasilFIX("rujukan")("peserta")("nik")
                rujukan_peserta_noKartu = HasilFIX("rujukan")("peserta")("noKartu")
                rujukan_peserta_pisa = HasilFIX("rujukan")("peserta")("pisa")
                rujukan_peserta_provUmum_kdProvider = HasilFIX("rujukan")("peserta")("provUmum")("kdProvider")
                rujukan_peserta_provUmum_nmProvider = HasilFIX("rujukan")("peserta")("provUmum")("nmProvider")
                rujukan_peserta_sex = HasilFIX("rujukan")("peserta")("sex")
                rujukan_peserta_statusPeserta_keterangan = HasilFIX("rujukan")("peserta")("statusPeserta")("keterangan")
                rujukan_peserta_statusPeserta_kode = HasilFIX("rujukan")("peserta")("statusPeserta")("kode")
                rujukan_peserta_tglCetakKartu = HasilFIX("rujukan")("peserta")("tglCetakKartu")
                rujukan_peserta_tglLahir = HasilFIX("rujukan")("peserta")("tglLahir")
                rujukan_peserta_tglTAT = HasilFIX("rujukan")("peserta")("tglTAT")
                rujukan_peserta_tglTMT = HasilFIX("rujukan")("peserta")("tglTMT")
                rujukan_peserta_umur_umurSaatPelayanan = HasilFIX("rujukan")("peserta")("umur")("umurSaatPelayanan")
                rujukan_peserta_umur_umurSekarang = HasilFIX("rujukan")("peserta")("umur")("umurSekarang")
                rujukan_poliRujukan_kode = HasilFIX("rujukan")("poliRujukan")("kode")
                rujukan_poliRujukan_nama = HasilFIX("rujukan")("poliRujukan")("nama")
                rujukan_provPerujuk_kode = HasilFIX("rujukan")("provPerujuk")("kode")
                rujukan_provPerujuk_nama = HasilFIX("rujukan")("provPerujuk")("nama")
                rujukan_tglKunjungan = HasilFIX("rujukan")("tglKunjungan")
            Else
                rujukan_diagnosa_kode = ""
                rujukan_diagnosa_nama = ""
                rujukan_keluhan = ""
                rujukan_no_rujukan = ""
                rujukan_peserta_informasi_noSKTM = ""
                rujukan_peserta_jenisPeserta_Keterangan = ""
                rujukan_peserta_hakKelas_Keterangan = ""
                rujukan_peserta_nama = ""
                rujukan_peserta_nik = ""
                rujukan_peserta_noKartu = ""
                rujukan_peserta_mr_noMR = ""
                rujukan_peserta_pisa = ""
                rujukan_peserta_provUmum_kdProvider = ""
                rujukan_peserta_provUmum_nmProvider = ""
                rujukan_peserta_sex = ""
                rujukan_peserta_statusPeserta_keterangan = ""
                rujukan_peserta_tglCetakKartu = ""
                rujukan_peserta_tglLahir = ""
                rujukan_peserta_tglTAT = ""
                rujukan_peserta_tglTMT = ""
                rujukan_peserta_umur_umurSaatPelayanan = ""
                rujukan_poliRujukan_kode = ""
                rujukan_poliRujukan_nama = ""
                rujukan_provPerujuk_kode = ""
                rujukan_provPerujuk_nama = ""
                rujukan_tglKunjungan = ""
                rujukan_pelayanan_nama_pelayanan = ""
                rujukan_pelayanan_kode_pelayanan = ""
                rujukan_peserta_cob_nmAsuransi = ""
                rujukan_peserta_cob_noAsuransi = ""
                rujukan_peserta_cob_tglTAT = ""
                rujukan_peserta_cob_tglTMT = ""
                rujukan_peserta_hakKelas_Kode = ""
                rujukan_peserta_informasi_dinsos = ""
                rujukan_peserta_informasi_prolanisPRB = ""
                rujukan_peserta_jenisPeserta_Kode = ""
                rujukan_peserta_mr_noTelepon = ""
                rujukan_peserta_statusPeserta_kode = ""
                rujukan_peserta_umur_umurSekarang = ""
            End If

            Dim resultLine As String
            ' The previous result is removed, so the file always holds just the answer to the
            ' latest request.
            Dim txtPath As String = path + "SEP_HASILCARI.txt"
            If (File.Exists(txtPath)) Then
                File.Delete(txtPath)
            End If

            ' Forty-one columns joined by "^": code, message, then the 39 fields. Readers split by
            ' position, so this order, which differs from the declaration order above, is the
            ' layout they rely on. A value that itself contains "^" would add a column.
            resultLine =
                ServerCode & "^" &
                ServerMessage & "^" &
                rujukan_diagnosa_kode & "^" &
                rujukan_diagnosa_nama & "^" &
                rujukan_keluhan & "^" &
                rujukan_no_rujukan & "^" &
                rujukan_pelayanan_nama_pelayanan & "^" &
                rujukan_pelayanan_kode_pelayanan & "^" &
                rujukan_peserta_cob_nmAsuransi & "^" &
                rujukan_peserta_cob_noAsuransi & "^" &
                rujukan_peserta_cob_tglTAT & "^" &
                rujukan_peserta_cob_tglTMT & "^" &
                rujukan_peserta_hakKelas_Keterangan & "^" &
                rujukan_peserta_hakKelas_Kode & "^" &
                rujukan_peserta_informasi_dinsos & "^" &
                rujukan_peserta_informasi_noSKTM & "^" &
                rujukan_peserta_informasi_prolanisPRB & "^" &
                rujukan_peserta_jenisPeserta_Keterangan & "^" &
                rujukan_peserta_jenisPeserta_Kode & "^" &
                rujukan_peserta_mr_noMR & "^" &
                rujukan_peserta_mr_noTelepon & "^" &
                rujukan_peserta_nama & "^" &
                rujukan_peserta_nik & "^" &
                rujukan_peserta_noKartu & "^" &
                rujukan_peserta_pisa & "^" &
                rujukan_peserta_provUmum_kdProvider & "^" &
                rujukan_peserta_provUmum_nmProvider & "^" &
                rujukan_peserta_sex & "^" &
                rujukan_peserta_statusPeserta_keterangan & "^" &
                rujukan_peserta_statusPeserta_kode & "^" &
                rujukan_peserta_tglCetakKartu & "^" &
                rujukan_peserta_tglLahir & "^" &
                rujukan_peserta_tglTAT & "^" &
                rujukan_peserta_tglTMT & "^" &
                rujukan_peserta_umur_umurSaatPelayanan & "^" &
                rujukan_peserta_umur_umurSekarang & "^" &
                rujukan_poliRujukan_kode & "^" &
                rujukan_poliRujukan_nama & "^" &
                rujukan_provPerujuk_kode & "^" &
                rujukan_provPerujuk_nama & "^" &
                rujukan_tglKunjungan

            Dim objWriter = New StreamWriter(txtPath, True)
            objWriter.WriteLine(resultLine)
            objWriter.Close()

            ' The request is removed only after the result line is written. Any exception before
            ' this point leaves it in place for another attempt on the next tick.
            Dim requestPath As String = path + "SEP_RUJUKAN.txt"

            If File.Exists(requestPath) Then
                File.Delete(requestPath)
            End If

            Timer1.Enabled = True

        Catch ex As Exception

            Dim logLine As String

            ' An empty code means the service never answered; after a "200" the reply could not
            ' be read. Either way the exception text and a hint stand in for the message.
            If ServerCode = "" OrElse ServerCode = "200" Then
                ServerCode = "..."
                ' The message carries a newline, so this log entry spans two lines. The hint asks
                ' the user to check the internet connection and the card number.
                ServerMessage = ex.Message & vbNewLine & "Pastikan Anda Terhubung Dengan Internet dan Pastikan Anda Memasukkan Nomor Kartu Dengan Benar"
                logLine = ServerCode & "^" & ServerMessage
            Else
                logLine = ServerCode & "^" & ServerMessage
            End If
            ' Failures are written to SEP_RESPONSE.txt, not to the result file. Since the request
            ' file is kept, a request that keeps failing is retried and logged again on each tick.
            BuatLog(logLine)
            Timer1.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' A database null becomes an empty string; any other value goes through VB's conversion to
    ''' String.
    ''' </summary>
    Function GetFieldString(ByVal sDummy As Object) As String
        If Not IsDBNull(sDummy) Then
            GetFieldString = CType(sDummy, String)
        Else
            GetFieldString = ""
        End If
    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Each tick runs one full poll. LoadData switches the timer off while it works and back on
        ' before it returns.
        LoadData()
    End Sub

    Private Sub TutupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TutupToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A wrong key, bad padding, a missing "response" value or text that is not Base64 throws, and
    ''' the exception reaches the handler in LoadData.
    ''' </summary>
    Public Function Decrypt(ByVal key As String, ByVal data As String) As String
        ' The key and the IV are both derived from this same string; GetHashKeys returns them in
        ' that order.
        Dim KeyHash As Byte()() = GetHashKeys(key)

        Return DecryptStringFromBytes_Aes(data, KeyHash(0), KeyHash(1))
    End Function

    ''' <summary>
    ''' The Base64 decoding runs before the argument checks. Empty text decodes to an empty array
    ''' and is rejected by the first check, while malformed text throws FormatException first.
    ''' </summary>
    Private Function DecryptStringFromBytes_Aes(ByVal cipherTextString As String, ByVal [Key] As Byte(), ByVal IV As Byte()) As String
        Dim cipherText As Byte() = Convert.FromBase64String(cipherTextString)
        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If
        If [Key] Is Nothing OrElse [Key].Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If

        ' Declare the string used to hold
        ' the decrypted text.
        Dim plaintext As String = Nothing

        ' Create an Aes object
        ' with the specified key and IV.
        Using aesAlg As Aes = Aes.Create()
            ' Aes.Create uses CBC mode with PKCS7 padding by default. The 32-byte key therefore
            ' gives AES-256, and the IV must be exactly 16 bytes.
            aesAlg.Key = [Key]
            aesAlg.IV = IV
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            ' Create the streams used for decryption.
            Using msDecrypt = New MemoryStream(cipherText)
                Using csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)

                    ' Read the decrypted bytes from the decrypting stream
                    ' and place them in a string.
                    Using srDecrypt = New StreamReader(csDecrypt)
                        ' The StreamReader decodes the plaintext as UTF-8 unless it finds a
                        ' byte-order mark that says otherwise.
                        plaintext = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using

        End Using

        Return plaintext
    End Function

    Private Function GetHashKeys(ByVal key As String) As Byte()()
        ' Upper bound 1, so the array holds two slots: index 0 for the key and index 1 for the IV.
        Dim result = New Byte(1)() {}

        Dim enc As Encoding = Encoding.UTF8

        Dim rawKey As Byte() = enc.GetBytes(key)
        ' The key and IV inputs are the same bytes, so both hashes below are equal.
        Dim rawIV As Byte() = enc.GetBytes(key)

        Dim sha2 As SHA256 = New SHA256CryptoServiceProvider

        ' hash
        Dim hashKey As Byte() = sha2.ComputeHash(rawKey)
        ' Both digests are 32 bytes. The key keeps all 32, and the resize that follows cuts the IV
        ' to its first 16 bytes, so the IV equals the first half of the key.
        Dim hashIV As Byte() = sha2.ComputeHash(rawIV)

        ' resize IV
        Array.Resize(hashIV, 16)

        ' Decrypt reads slot 0 as the AES key and slot 1 as the IV; swapping them would break
        ' decryption.
        result(0) = hashKey
        result(1) = hashIV

        Return result
    End Function

End Class
