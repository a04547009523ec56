' Reads a referral number from a text file, fetches that referral from a web service and writes
' the answer as one caret-separated line to an output file. Main only calls LoadData. LoadData
' gets the consumer id, secret key and base URL from a stored procedure, signs the request with
' headers, parses the JSON reply and flattens its fields into one line. ServerMessage and
' ServerCode are module fields shared by the success path and the Catch block, which uses them to
' choose what to log through BuatLog. A missing input file, missing settings and every exception
' go to the log file, not the output file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Module Module1
    ''' <summary>
    ''' ServerMessage and ServerCode hold metaData's message and code. They stay Nothing until the
    ''' reply is parsed, and the Catch block relies on that to tell early failures from
    ''' server-reported ones.
    ''' </summary>
    Dim ServerMessage As String
    Dim ServerCode As String
    ''' <summary>
    ''' Deletes the log file before writing, so the append-mode writer always starts from an empty
    ''' file and the file holds only the latest message.
    ''' </summary>
    Public Sub BuatLog(ByVal isi As String)
        Dim filePath As String
        filePath = "D:\xampp\htdocs\dorsadex\api\SEP_RESPONSE.txt"
        If (File.Exists(filePath)) Then
            File.Delete(filePath)
        End If

        Dim objWriter As New System.IO.StreamWriter(filePath, True)
        objWriter.WriteLine(isi)
        objWriter.Close()
    End Sub
    Public Sub LoadData()
        Try
            Dim objReader As StreamReader = Nothing
            Dim sRujukn As String

            ' Without the input file, LoadData logs and returns before any database or network
            ' call, and the output file is left untouched.
            If File.Exists("D:\xampp\htdocs\dorsadex\api\SEP_RUJUKAN.txt") Then
                Try
                    objReader = New StreamReader("D:\xampp\htdocs\dorsadex\api\SEP_RUJUKAN.txt")
                    sRujukn = objReader.ReadToEnd
                    objReader.Close()
                Catch exp As Exception
                    ' Closes the reader before rethrowing so the input file is not left open; the
                    ' rethrow lands in the outer Catch with ServerCode still Nothing.
                    If objReader IsNot Nothing Then
                        objReader.Close()
                    End If
                    Throw exp
                End Try
            Else
                BuatLog("File SEP_RUJUKAN Tidak Ditemukan..")
                Exit Sub
            End If


            Dim objCek As New ClsConn.ClsConnSQL
            Dim sCpc As String
            Dim sUrlCariRuj As String
            Dim sSecretKey As String
            Dim oData1 As DataSet
            ' The result is expected to hold at least three tables, each read at its first cell:
            ' table 0 the consumer id, table 1 the secret key, table 2 the base URL. Only table
            ' 0's row count is checked, so an empty table 1 or 2 throws into the outer Catch.
            oData1 = objCek.Spd_Gen("spd_CekDataSEP_TEMPPARAM", "SEP_URLCARIRUJ")
            If oData1.Tables(0).Rows.Count <> 0 Then
                ' GetFieldString turns a database null into "", so a null setting gives an empty
                ' key or URL rather than an exception here.
                sCpc = GetFieldString(oData1.Tables(0).Rows(0)(0))
                sSecretKey = GetFieldString(oData1.Tables(1).Rows(0)(0))
                sUrlCariRuj = GetFieldString(oData1.Tables(2).Rows(0)(0))
            Else
                sCpc = ""
                sSecretKey = ""
                sUrlCariRuj = ""
                BuatLog("Setting URL dll Belum Di Set..")
                Exit Sub
            End If

            ''Tambahan untuk pencarian rujukan
            Dim tStamp As Integer = (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds()
            ' Signs the request with HMAC-SHA256 keyed by sSecretKey over "consId&timestamp". The
            ' timestamp is whole seconds since 1970-01-01 UTC, rounded into an Integer. For
            ' example, cons id 1234 at 1500000000 gives the message "1234&1500000000".
            Dim oCrypt As New HMACSHA256(Encoding.UTF8.GetBytes(sSecretKey))
            Dim Hash() As Byte = oCrypt.ComputeHash(Encoding.UTF8.GetBytes(sCpc & "&" & tStamp.ToString))

            ''Sign
            Dim sSignature As String
            ' The 32-byte HMAC becomes a 44-character Base64 string for the signature header.
            sSignature = Convert.ToBase64String(Hash)
            Dim sUrlUnica As String
            ' The URL is part of the format string, so a brace in it would be read as a format
            ' item. The whole file text becomes the last URL segment, including any trailing line
            ' break.
            sUrlUnica = String.Format(Trim(sUrlCariRuj) & "/{0}", sRujukn)
            Dim myClientCaRuj = New WebClient

            ''add a request header
            Dim sResp As String
            ' The timestamp header must be the exact value that was signed, so tStamp is computed
            ' once and reused for both.
            myClientCaRuj.Headers.Set("X-cons-id", sCpc)
            myClientCaRuj.Headers.Set("X-timestamp", tStamp.ToString)
            myClientCaRuj.Headers.Set("X-signature", sSignature)
            ' WebClient throws a WebException on a non-success HTTP status, so such replies reach
            ' the Catch block with ServerCode still Nothing.
            sResp = myClientCaRuj.DownloadString(New Uri(sUrlUnica))
            Dim oJsonRuj As JObject = JObject.Parse(sResp)
            ' A missing metaData object makes the second indexer run on Nothing and throw, which
            ' is also caught. The JToken values convert implicitly to String.
            ServerMessage = oJsonRuj("metaData")("message")
            ServerCode = oJsonRuj("metaData")("code")

            Dim SDiag As String
            Dim SNmDiag As String
            Dim SKeluh As String
            Dim SNoSep As String
            Dim SNmPel As String
            Dim SKodePel As String
            Dim SNmAsu As String
            Dim SNokaAsu As String
            Dim STglTatAsu As String
            Dim STglTmtAsu As String
            Dim SHakKet As String
            Dim SHakKl As String
            Dim SInfoDinsos As String
            Dim SNoSKTM As String
            Dim SInfoPrb As String
            Dim SJnsPesrtKet As String
            Dim SJnsPesrt As String
            Dim SNoMR As String
            Dim SNoTelp As String
            Dim SNmPes As String
            Dim SNoNik As String
            Dim SNoKa As String
            Dim SPisa As String
            Dim sKdProv As String
            Dim sNmProv As String
            Dim SSex As String
            Dim SSttPeserta As String
            Dim SSttKode As String
            Dim STglCtk As String
            Dim STglLahir As String
            Dim STglTat As String
            Dim STglTmt As String
            Dim SUmrSkr As String
            Dim SUmrSkrg As String
            Dim SPliRk As String
            Dim SPliNmRk As String
            Dim SPrvPerjKd As String
            Dim SPrvPerjNm As String
            Dim STglKun As String
            ' Only code "200" reads response.rujukan. If any nested object there is missing, the
            ' indexer throws, and the Catch block sees "200" and reports the exception instead of
            ' the server's message.
            If ServerCode = "200" Then
                SDiag = oJsonRuj("response")("rujukan")("diagnosa")("kode")
                SNmDiag = oJsonRuj("response")("rujukan")("diagnosa")("nama")
                SKeluh = oJsonRuj("response")("rujukan")("keluhan")

                SNoSep = oJsonRuj("response")("rujukan")("noKunjungan")

                SNmPel = oJsonRuj("response")("rujukan")("pelayanan")("nama")
                SKodePel = oJsonRuj("response")("rujukan")("pelayanan")("kode")

                SNmAsu = oJsonRuj("response")("rujukan")("peserta")("cob")("nmAsuransi")
                SNokaAsu = oJsonRuj("response")("rujukan")("peserta")("cob")("noAsuransi")
                STglTatAsu = oJsonRuj("response")("rujukan")("peserta")("cob")("tglTAT")
                STglTmtAsu = oJsonRuj("response")("rujukan")("peserta")("cob")("tglTMT")

                SHakKet = oJsonRuj("response")("rujukan")("peserta")("hakKelas")("keterangan")
                SHakKl = oJsonRuj("response")("rujukan")("peserta")("hakKelas")("kode")

                SInfoDinsos = oJsonRuj("response")("rujukan")("peserta")("informasi")("dinsos")
                SNoSKTM = oJsonRuj("response")("rujukan")("peserta")("informasi")("noSKTM")
                SInfoPrb = oJsonRuj("response")("rujukan")("peserta")("informasi")("prolanisPRB")

                SJnsPesrtKet = oJsonRuj("response")("rujukan")("peserta")("jenisPeserta")("keterangan")
                SJnsPesrt = oJsonRuj("response")("rujukan")("peserta")("jenisPeserta")("kode")

                SNoMR = oJsonRuj("response")("rujukan")("peserta")("mr")("noMR")
                SNoTelp = oJsonRuj("response")("rujukan")("peserta")("mr")("noTelepon")

                SNmPes = oJsonRuj("response")("rujukan")("peserta")("nama")
                SNoNik = oJsonRuj("response")("rujukan")("peserta")("nik")
                SNoKa = oJsonRuj("response")("rujukan")("peserta")("noKartu")

                SPisa = oJsonRuj("response")("rujukan")("peserta")("pisa")

                sKdProv = oJsonRuj("response")("rujukan")("peserta")("provUmum")("kdProvider")
                sNmProv = oJsonRuj("response")("rujukan")("peserta")("provUmum")("nmProvider")

                SSex = oJsonRuj("response")("rujukan")("peserta")("sex")

                SSttPeserta = oJsonRuj("response")("rujukan")("peserta")("statusPeserta")("keterangan")
                SSttKode = oJsonRuj("response")("rujukan")("peserta")("statusPeserta")("kode")

                STglCtk = oJsonRuj("response")("rujukan")("peserta")("tglCetakKartu")
                STglLahir = oJsonRuj("response")("rujukan")("peserta")("tglLahir")
                STglTat = oJsonRuj("response")("rujukan")("peserta")("tglTAT")
                STglTmt = oJsonRuj("response")("rujukan")("peserta")("tglTMT")

                SUmrSkr = oJsonRuj("response")("rujukan")("peserta")("umur")("umurSaatPelayanan")
                SUmrSkrg = oJsonRuj("response")("rujukan")("peserta")("umur")("umurSekarang")

                SPliRk = oJsonRuj("response")("rujukan")("poliRujukan")("kode")
                SPliNmRk = oJsonRuj("response")("rujukan")("poliRujukan")("nama")

                SPrvPerjKd = oJsonRuj("response")("rujukan")("provPerujuk")("kode")
                SPrvPerjNm = oJsonRuj("response")("rujukan")("provPerujuk")("nama")

                STglKun = oJsonRuj("response")("rujukan")("tglKunjungan")

            Else
                ' For any other code every field is blanked, so the output line keeps the same
                ' field count and only code and message carry content.
                SDiag = ""
                SNmDiag = ""
                SKeluh = ""

                SNoSep = ""

                SNmPel = ""
                SKodePel = ""

                SNmAsu = ""
                SNokaAsu = ""
                STglTatAsu = ""
                STglTmtAsu = ""

                SHakKet = ""
                SHakKl = ""
                SInfoDinsos = ""
                SNoSKTM = ""
                SInfoPrb = ""

                SJnsPesrtKet = ""
                SJnsPesrt = ""

                SNoMR = ""
                SNoTelp = ""
                SNmPes = ""
                SNoNik = ""
                SNoKa = ""
                SPisa = ""
                sKdProv = ""
                sNmProv = ""
                SSex = ""
                SSttPeserta = ""
                SSttKode = ""
                STglCtk = ""
                STglLahir = ""
                STglTat = ""
                STglTmt = ""
                SUmrSkr = ""
                SUmrSkrg = ""
                SPliRk = ""
                SPliNmRk = ""
                SPrvPerjKd = ""
                SPrvPerjNm = ""
                STglKun = ""
            End If

            Dim vReg(0) As String
            Dim vFil As String

            ' The output file is deleted first so it holds only this lookup's line.
            vFil = "D:\SEP_HASILCARI.txt"

            If (System.IO.File.Exists(vFil)) Then
                File.Delete(vFil)
            End If
            ' Joins 41 fields with "^" in a fixed order, starting with code and message and ending
            ' with the visit date. A non-200 reply gives "code^message" followed by 39 carets.
            ' JSON nulls become empty fields because & treats Nothing as "". A "^" inside any
            ' value would shift every later field for a reader that splits on it.
            vReg(0) = ServerCode & "^" & ServerMessage & "^" & SDiag & "^" & SNmDiag & "^" & SKeluh & "^" _
                          & SNoSep & "^" & SNmPel & "^" & SKodePel & "^" & SNmAsu & "^" & SNokaAsu _
                          & "^" & STglTatAsu & "^" & STglTmtAsu & "^" & SHakKet & "^" & SHakKl _
                          & "^" & SInfoDinsos & "^" & SNoSKTM & "^" & SInfoPrb & "^" & SJnsPesrtKet _
                          & "^" & SJnsPesrt & "^" & SNoMR & "^" & SNoTelp & "^" & SNmPes _
                          & "^" & SNoNik & "^" & SNoKa & "^" & SPisa & "^" & sKdProv _
                          & "^" & sNmProv & "^" & SSex & "^" & SSttPeserta & "^" & SSttKode _
                          & "^" & STglCtk & "^" & STglLahir & "^" & STglTat & "^" & STglTmt _
                          & "^" & SUmrSkr & "^" & SUmrSkrg & "^" & SPliRk & "^" & SPliNmRk _
                          & "^" & SPrvPerjKd & "^" & SPrvPerjNm & "^" & STglKun




            Dim objWriter As New System.IO.StreamWriter(vFil, True)
            objWriter.WriteLine(vReg(0))
            objWriter.Close()


        Catch ex As Exception
            Dim vRegEr(0) As String
            ' In VB a Nothing string equals "", so this branch covers every failure before
            ' metaData was read. That includes the file read, the database call, the HTTP request
            ' and JSON parsing. After a "200" it covers a response that could not be read. "..."
            ' stands in for the server code.
            If ServerCode = "" OrElse ServerCode = "200" Then
                ServerCode = "..."
                ServerMessage = ex.Message & vbCrLf & "Pastikan Anda Terhubung Dengan Internet dan Pastikan Anda Memasukkan Nomor Kartu Dengan Benar"
                vRegEr(0) = ServerCode & "^" & ServerMessage
            Else
                ' Any other code already came from the server, so its own message is logged
                ' unchanged.
                vRegEr(0) = ServerCode & "^" & ServerMessage
            End If
            ' The error line has only two fields and goes to the log file, not the output file.
            BuatLog(vRegEr(0))
        End Try
    End Sub

    ''' <summary>
    ''' Maps DBNull to "". Any other value is converted to String implicitly on return, and Nothing
    ''' comes back as Nothing.
    ''' </summary>
    Public Function GetFieldString(ByVal sDummy As Object) As String
        If IsDBNull(sDummy) Then
            Return ""
        Else
            Return sDummy
        End If
    End Function

    ''' <summary>
    ''' Entry point. It runs one lookup and exits, and its outcome is reported only through the two
    ''' files.
    ''' </summary>
    Public Sub Main()
        LoadData()
    End Sub
End Module
