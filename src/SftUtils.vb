' Web-service operations that keep connection and mail settings in a JSON file, and that read,
' replace, back up, delete and mail one day's sales from a MySQL database, plus invoice lookups in
' a second database. Every public method hands its work as a lambda to Answer, which checks the
' caller against the app settings, runs the lambda and wraps its result or exception message in a
' JSON stream. Settings pass through ReadValues and WriteValues, which store password entries
' encrypted under the caller's password. Connect builds each connection from those settings, and
' Command turns day strings into a half-open date range for the shared WHERE clauses. Backups are
' JSON DataSets, one file per day.
Namespace Global.Sft_WSDL_Libs
    Public Class SftUtils
        ''' <summary>
        ''' One JSON file holds both the database keys and the email keys, and each write rewrites
        ''' the whole file.
        ''' </summary>
        Private ReadOnly strDataFile As String = Sft_WSDL.Sft.ManSftPath & "WSDL\Data.json"
        ''' <summary>
        ''' Order matters: WriteValues pairs these keys by position with the values UpdateData
        ''' passes, and Connect looks up the Svr, Usr and Pas entries by system prefix.
        ''' </summary>
        Private ReadOnly strDataKeys() As String = {"PdvSvr", "PdvUsr", "PdvPas", "FacSvr", "FacUsr", "FacPas", "FacLic", "PortHf", "PortTS"}
        Private ReadOnly strEmailKeys() As String = {"EmailAccount", "EmailPassword", "EmailServer", "EmailPort", "EmailSSL"}
        ''' <summary>
        ''' Values under these keys are stored encrypted with the request password and decrypted on
        ''' read; every other key is stored as given.
        ''' </summary>
        Private ReadOnly strPassKeys() As String = {"PdvPas", "FacPas", "EmailPassword"}
        Private Const strSalesWhere As String = " FROM sales WHERE sale_date >= @b AND sale_date < @e"
        Private Const strInvoicesWhere As String = " FROM invoices WHERE invoice_date >= @b AND invoice_date < @e"

        Public Function UpdateData(ByVal user As String, ByVal password As String, ByVal PdvSvr As String, ByVal PdvUsr As String, ByVal PdvPas As String, ByVal FacSvr As String, ByVal FacUsr As String, ByVal FacPas As String, ByVal FacLic As String, ByVal PortHf As String, ByVal PortTS As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function() WriteValues(password, strDataKeys, PdvSvr, PdvUsr, PdvPas, FacSvr, FacUsr, FacPas, FacLic, PortHf, PortTS))
        End Function

        Public Function RequestData(ByVal user As String, ByVal password As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function() ReadValues(password, strDataKeys))
        End Function

        Public Function UpdateEmailData(ByVal user As String, ByVal password As String, ByVal EmailAccount As String, ByVal EmailPassword As String, ByVal EmailServer As String, ByVal EmailPort As String, ByVal EmailSSL As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function() WriteValues(password, strEmailKeys, EmailAccount, EmailPassword, EmailServer, EmailPort, EmailSSL))
        End Function

        Public Function RequestEmailData(ByVal user As String, ByVal password As String, ByVal strType As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function()
                                              Dim dicEmail As Dictionary(Of String, String) = ReadValues(password, strEmailKeys)
                                              ' An empty or missing type returns every email
                                              ' setting; a known key returns just its value, which
                                              ' is null if it was never stored.
                                              If String.IsNullOrEmpty(strType) Then Return dicEmail
                                              ' Unknown names throw, and Answer turns that into
                                              ' Result false with the Message "Unknown type".
                                              If Not dicEmail.ContainsKey(strType) Then Throw New ArgumentException("Unknown type")
                                              Return dicEmail(strType)
                                          End Function)
        End Function

        Public Function BKSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String, ByVal strIpAddress As String) As Stream
            ' Data is the number of rows written to the day's backup, which overwrites any earlier
            ' backup of that day.
            Return Answer(user, password, Function() WriteBackup(password, strDBDate))
        End Function

        Public Function LoadSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String, ByVal strFact As String, ByVal strFactDateBegin As String, ByVal strFactDateEnd As String, ByVal strIpAddress As String, ByVal strReadBkFile As String) As Stream
            Return Answer(user, password, Function()
                                              ' With strReadBkFile the day's sales come from the
                                              ' backup file, which throws if none exists;
                                              ' otherwise they come from the pdv database. A date
                                              ' not in yyyy-MM-dd form throws in ParseDate either
                                              ' way.
                                              Dim dsSale As DataSet = If(IsYes(strReadBkFile), ReadBackup(strDBDate), ReadSales(password, strDBDate))
                                              ' Invoices for their own inclusive date range are
                                              ' added as an "Invoices" table next to "Sales" in
                                              ' the same DataSet.
                                              If IsYes(strFact) Then Fill(dsSale, "Invoices", password, "Fac", "SELECT folio, invoice_date, rfc, total" & strInvoicesWhere & " ORDER BY folio", strFactDateBegin, strFactDateEnd)
                                              Return dsSale
                                          End Function)
        End Function

        Public Function SaveSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String, ByVal strBK As String, ByVal strIpAddress As String, ByVal strDSet As String, ByVal strDwn As String, ByVal strInvR As String, ByVal folFix As String, ByVal lastFol As String) As Stream
            Return Answer(user, password, Function()
                                              ' Only the "Sales" table of the posted DataSet JSON
                                              ' is used.
                                              Dim dtSale As DataTable = JsonConvert.DeserializeObject(Of DataSet)(strDSet).Tables("Sales")
                                              ' The backup is taken before the delete and outside
                                              ' the transaction, so it keeps the rows as they were
                                              ' even if the save later fails.
                                              If IsYes(strBK) Then WriteBackup(password, strDBDate)
                                              ' With folFix, folios are renumbered from lastFol +
                                              ' 1; otherwise each row keeps its own folio.
                                              ' Example: lastFol 100 and three rows give 101, 102
                                              ' and 103.
                                              Dim intFolio As Integer = If(IsYes(folFix), CInt(lastFol), 0)
                                              Dim intRows As Integer = 0
                                              ' The delete and the inserts share one transaction;
                                              ' if any statement throws, the Using block ends
                                              ' without Commit, the transaction is rolled back and
                                              ' the day's old rows stay.
                                              Using objConn As MySqlConnection = Connect(password, "Pdv"), objTrans As MySqlTransaction = objConn.BeginTransaction()
                                                  ' With strInvR, invoiced rows already stored for the
                                                  ' day are kept, and incoming invoiced rows are
                                                  ' skipped below so they are not inserted twice.
                                                  Command(objConn, "DELETE" & strSalesWhere & If(IsYes(strInvR), " AND invoiced = 0", ""), strDBDate, strDBDate, objTrans).ExecuteNonQuery()
                                                  For Each drSale As DataRow In dtSale.Rows
                                                      ' The skip comes before the increment, so
                                                      ' renumbering counts only inserted rows. Example:
                                                      ' lastFol 200 and rows A, B (invoiced) and C give A
                                                      ' 201 and C 202, while the stored B keeps its folio.
                                                      If IsYes(strInvR) AndAlso CBool(drSale("invoiced")) Then Continue For
                                                      intFolio += 1
                                                      Dim objCmd As New MySqlCommand("INSERT INTO sales (folio, sale_date, total, invoiced) VALUES (@folio, @date, @total, @invoiced)", objConn, objTrans)
                                                      objCmd.Parameters.AddWithValue("@folio", If(IsYes(folFix), intFolio, drSale("folio")))
                                                      objCmd.Parameters.AddWithValue("@date", drSale("sale_date"))
                                                      objCmd.Parameters.AddWithValue("@total", drSale("total"))
                                                      objCmd.Parameters.AddWithValue("@invoiced", CBool(drSale("invoiced")))
                                                      intRows += objCmd.ExecuteNonQuery()
                                                  Next
                                                  objTrans.Commit()
                                              End Using
                                              ' strDwn returns the day as now stored, ordered by
                                              ' folio; otherwise Data is the count of inserted
                                              ' rows.
                                              If IsYes(strDwn) Then Return ReadSales(password, strDBDate)
                                              Return intRows
                                          End Function)
        End Function

        Public Function CleanUpSales(ByVal user As String, ByVal password As String, ByVal strDBDates As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function()
                                              Dim intRows As Integer = 0
                                              Using objConn As MySqlConnection = Connect(password, "Pdv")
                                                  ' Each comma-separated day is trimmed and deleted by
                                                  ' its own statement, with no transaction. A bad
                                                  ' entry throws after the earlier days are already
                                                  ' deleted, and the answer then carries only the
                                                  ' error.
                                                  For Each strDBDate As String In strDBDates.Split(","c)
                                                      intRows += Command(objConn, "DELETE" & strSalesWhere, strDBDate.Trim(), strDBDate.Trim()).ExecuteNonQuery()
                                                  Next
                                              End Using
                                              Return intRows
                                          End Function)
        End Function

        Public Function RequestRfc(ByVal user As String, ByVal password As String, ByVal strFactDateBegin As String, ByVal strFactDateEnd As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function()
                                              Dim lstRfc As New List(Of String)
                                              ' Distinct RFCs over the inclusive range, sorted,
                                              ' returned as a JSON array.
                                              Using objConn As MySqlConnection = Connect(password, "Fac"), objReader As MySqlDataReader = Command(objConn, "SELECT DISTINCT rfc" & strInvoicesWhere & " ORDER BY rfc", strFactDateBegin, strFactDateEnd).ExecuteReader()
                                                  While objReader.Read()
                                                      lstRfc.Add(objReader.GetString(0))
                                                  End While
                                              End Using
                                              Return lstRfc
                                          End Function)
        End Function

        Public Function SendEmailSale(ByVal user As String, ByVal password As String, ByVal strEmailTo As String, ByVal strDBDate As String, ByVal strF As String, ByVal strSucName As String, ByVal bolInvR As String, ByVal strIpAddress As String) As Stream
            Return Answer(user, password, Function()
                                              ' This method works from the backup file, not the
                                              ' database, so BKSale must have run for that day.
                                              Dim dsSale As DataSet = ReadBackup(strDBDate)
                                              Dim dtSale As DataTable = dsSale.Tables("Sales")
                                              If IsYes(bolInvR) Then
                                                  ' Select() returns a snapshot array, so rows can be
                                                  ' deleted while looping. AcceptChanges then drops
                                                  ' them, so the count, the total and the attached
                                                  ' DataSet all leave out invoiced sales.
                                                  For Each drSale As DataRow In dtSale.Select()
                                                      If CBool(drSale("invoiced")) Then drSale.Delete()
                                                  Next
                                                  dtSale.AcceptChanges()
                                              End If
                                              ' Example: totals 10.5, 11.5 and 12.5, with the
                                              ' middle one invoiced and removed, give "Sales: 2"
                                              ' and "Total: 23.00".
                                              Dim decTotal As Decimal = 0
                                              For Each drSale As DataRow In dtSale.Rows
                                                  decTotal += CDec(drSale("total"))
                                              Next
                                              Dim dicEmail As Dictionary(Of String, String) = ReadValues(password, strEmailKeys)
                                              Using objMail As New MailMessage(), objSmtp As New SmtpClient(dicEmail("EmailServer"), CInt(dicEmail("EmailPort")))
                                                  objMail.From = New MailAddress(dicEmail("EmailAccount"))
                                                  ' MailAddressCollection.Add accepts a
                                                  ' comma-separated list, so strEmailTo may hold
                                                  ' several recipients.
                                                  objMail.To.Add(strEmailTo)
                                                  objMail.Subject = strSucName & " " & strDBDate
                                                  objMail.Body = "Sales: " & dtSale.Rows.Count & vbCrLf & "Total: " & decTotal.ToString("0.00", CultureInfo.InvariantCulture)
                                                  ' The JSON of the filtered DataSet is attached;
                                                  ' without strF the attachment is named like the
                                                  ' backup file, yyyy-MM-dd.json.
                                                  objMail.Attachments.Add(New Attachment(New MemoryStream(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dsSale))), If(String.IsNullOrEmpty(strF), Path.GetFileName(BackupFile(strDBDate)), strF)))
                                                  objSmtp.EnableSsl = IsYes(dicEmail("EmailSSL"))
                                                  objSmtp.Credentials = New NetworkCredential(dicEmail("EmailAccount"), dicEmail("EmailPassword"))
                                                  objSmtp.Send(objMail)
                                              End Using
                                              ' Data is the number of sales reported in the mail.
                                              Return dtSale.Rows.Count
                                          End Function)
        End Function

        ' Checks the caller, runs the job and answers {"Result","Message","Data"} as a UTF-8 JSON stream.
        Private Function Answer(ByVal user As String, ByVal password As String, ByVal job As Func(Of Object)) As Stream
            ' The defaults describe a rejected call: Result false and Data null.
            Dim bolResult As Boolean = False
            Dim strMessage As String = "OK"
            Dim objData As Object = Nothing
            Try
                ' Both values must equal the app settings exactly; on a mismatch the job never
                ' runs.
                If user <> ConfigurationManager.AppSettings("User") OrElse password <> ConfigurationManager.AppSettings("Password") Then
                    strMessage = "Invalid user or password"
                Else
                    objData = job()
                    bolResult = True
                End If
            Catch ex As Exception
                ' Any exception from the job becomes the Message with Result false; writes the job
                ' made before failing are not undone here.
                strMessage = ex.Message
            End Try
            Return New MemoryStream(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {.Result = bolResult, .Message = strMessage, .Data = objData})))
        End Function

        ''' <summary>
        ''' Only "1" or "true" in any case count as yes; null, empty, "0" and anything else count as
        ''' no.
        ''' </summary>
        Private Function IsYes(ByVal strFlag As String) As Boolean
            Return strFlag = "1" OrElse String.Equals(strFlag, "true", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function ParseDate(ByVal strDate As String) As Date
            ' Exact format only: a slash-separated date throws a FormatException, which Answer
            ' reports as a failed call.
            Return Date.ParseExact(strDate, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        Private Function ReadData() As JObject
            ' A missing file reads as empty, so every setting then comes back null.
            Return If(File.Exists(strDataFile), JObject.Parse(File.ReadAllText(strDataFile)), New JObject())
        End Function

        ''' <summary>
        ''' Read-modify-write: keys not listed are kept, so the data and email settings survive each
        ''' other's updates. strValues(i) goes with strKeys(i). The method returns Nothing, so the
        ''' answer's Data is null.
        ''' </summary>
        Private Function WriteValues(ByVal password As String, ByVal strKeys() As String, ByVal ParamArray strValues() As String) As Object
            Dim objData As JObject = ReadData()
            For i As Integer = 0 To strKeys.Length - 1
                objData(strKeys(i)) = If(strPassKeys.Contains(strKeys(i)), Sft_WSDL.Encryption.Encrypt(strValues(i), password), strValues(i))
            Next
            File.WriteAllText(strDataFile, objData.ToString())
            Return Nothing
        End Function

        Private Function ReadValues(ByVal password As String, ByVal strKeys() As String) As Dictionary(Of String, String)
            Dim objData As JObject = ReadData()
            Dim dicValues As New Dictionary(Of String, String)
            For Each strKey As String In strKeys
                ' Value returns null for a missing key. Null is stored as is and never passed to
                ' Decrypt, so every requested key still appears in the dictionary.
                Dim strValue As String = objData.Value(Of String)(strKey)
                dicValues(strKey) = If(strValue IsNot Nothing AndAlso strPassKeys.Contains(strKey), Sft_WSDL.Encryption.Decrypt(strValue, password), strValue)
            Next
            Return dicValues
        End Function

        ' strSystem is "Pdv" (database pdv) or "Fac" (database fac), as the settings name them.
        Private Function Connect(ByVal password As String, ByVal strSystem As String) As MySqlConnection
            Dim dicData As Dictionary(Of String, String) = ReadValues(password, strDataKeys)
            ' System "Pdv" reads PdvSvr, PdvUsr and PdvPas and uses the database "pdv".
            Dim objBuilder As New MySqlConnectionStringBuilder With {.Server = dicData(strSystem & "Svr"), .UserID = dicData(strSystem & "Usr"), .Password = dicData(strSystem & "Pas"), .Database = strSystem.ToLower()}
            Dim objConn As New MySqlConnection(objBuilder.ConnectionString)
            ' The connection is opened here; the caller owns it and disposes of it with Using.
            objConn.Open()
            Return objConn
        End Function

        ' A command whose @b and @e take in the days from strDateBegin to strDateEnd, both included.
        Private Function Command(ByVal objConn As MySqlConnection, ByVal strSql As String, ByVal strDateBegin As String, ByVal strDateEnd As String, Optional ByVal objTrans As MySqlTransaction = Nothing) As MySqlCommand
            Dim objCmd As New MySqlCommand(strSql, objConn, objTrans)
            objCmd.Parameters.AddWithValue("@b", ParseDate(strDateBegin))
            ' Adding one day to the end makes the range inclusive, so a begin and end on the same
            ' day cover exactly that day.
            objCmd.Parameters.AddWithValue("@e", ParseDate(strDateEnd).AddDays(1))
            Return objCmd
        End Function

        ' Fills strTable of dsSale with the rows that strSql gives from strSystem's database for the days from strDateBegin to strDateEnd.
        Private Function Fill(ByVal dsSale As DataSet, ByVal strTable As String, ByVal password As String, ByVal strSystem As String, ByVal strSql As String, ByVal strDateBegin As String, ByVal strDateEnd As String) As DataSet
            Using objConn As MySqlConnection = Connect(password, strSystem)
                ' The adapter uses the already open connection, and Fill adds the rows under
                ' strTable, creating that table if needed.
                Dim objAdapter As New MySqlDataAdapter(Command(objConn, strSql, strDateBegin, strDateEnd))
                objAdapter.Fill(dsSale, strTable)
            End Using
            Return dsSale
        End Function

        Private Function ReadSales(ByVal password As String, ByVal strDBDate As String) As DataSet
            ' Both ends are the same day, so this reads exactly one day, ordered by folio.
            Return Fill(New DataSet(), "Sales", password, "Pdv", "SELECT folio, sale_date, total, invoiced" & strSalesWhere & " ORDER BY folio", strDBDate, strDBDate)
        End Function

        Private Function BackupFile(ByVal strDBDate As String) As String
            ' Re-formatting the parsed date gives the file name yyyy-MM-dd.json under the BK
            ' folder and rejects bad dates before any file access.
            Return Sft_WSDL.Sft.ManSftPath & "BK\" & ParseDate(strDBDate).ToString("yyyy-MM-dd") & ".json"
        End Function

        Private Function WriteBackup(ByVal password As String, ByVal strDBDate As String) As Integer
            Dim dsSale As DataSet = ReadSales(password, strDBDate)
            File.WriteAllText(BackupFile(strDBDate), JsonConvert.SerializeObject(dsSale))
            Return dsSale.Tables("Sales").Rows.Count
        End Function

        Private Function ReadBackup(ByVal strDBDate As String) As DataSet
            Dim strFile As String = BackupFile(strDBDate)
            ' The message carries the date as given, and the tests check its exact text.
            If Not File.Exists(strFile) Then Throw New FileNotFoundException("No backup file for " & strDBDate)
            Return JsonConvert.DeserializeObject(Of DataSet)(File.ReadAllText(strFile))
        End Function
    End Class
End Namespace
