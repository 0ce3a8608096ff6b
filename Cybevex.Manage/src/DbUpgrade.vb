' Brings the application database up to the version listed last in _Database/DBUpdates.xml.
' DatabaseUpdate first builds an empty database from CreateDB.sql when one is needed. It then
' walks the ordered version list and runs each SQL Server script that comes after the stored
' version. Some versions also trigger a post step that rewrites data row by row over ADO.NET, such
' as date conversions, tenant key generation and re-encryption of data service credentials. Each
' step logs its result, and some post steps rethrow their errors, which stops the whole upgrade.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Newtonsoft.Json.Linq
Imports System.Xml.Linq
Imports System.Globalization
Imports Talrarix.Encryption
Imports Cybevex.Common.Web
Imports Cybevex.Dal
Imports Cybevex.Data.Service
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Practices.ServiceLocation

Public Class DbUpgrade

    ''' <summary>
    ''' Updates the database to the current version
    ''' </summary>
    Public Shared Sub DatabaseUpdate()
        ' Set only when the create script ran, so the first-business-unit setting at the end is
        ' applied only to a new database.
        Dim isBlankDb As Boolean = False

        Dim dbconn As String = DbUtils.DboConn

        ' A blank database is created from scratch and then falls through to the normal upgrade
        ' loop; the version read after CreateDB.sql runs decides which later updates still apply.
        If DatabaseController.IsBlankDb() Then
            DatabaseController.ConfirmDboPermissions()

            Dim blankSql = File.ReadAllText(HttpContext.Current.Server.MapPath("_Database/CreateDB.sql"))
            ' ExecuteSQLScript reports failure through a returned message rather than an
            ' exception; an empty string means the script ran cleanly.
            Dim err As String = Dal.DataService.Instance.ExecuteSQLScript(dbconn, blankSql)
            ' A failed script is logged but does not stop the method, and the "Completed" entry
            ' below is still written.
            If err.Length > 0 Then
                EventLogController.Log("Database Init Error:" & vbCrLf & vbCrLf & err,
                                                 EventLevel.Errored)
            End If
            EventLogController.Log("Database Init Completed",
                                             EventLevel.Information)

            ' Assign the roles
            DatabaseController.AssignExecutorReaderWriter()

            isBlankDb = True
        End If

        ' Read after any create step, so a freshly built database reports the version its script
        ' left behind.
        Dim currentVersion As String = DatabaseController.GetVersion

        Dim items As IEnumerable
        Dim currentVerOffset As Boolean = False
        Try
            ' Versions are taken in document order from every update element's ver attribute, so
            ' the XML must list them oldest first. Nothing is run before the Select is enumerated
            ' in the loop below.
            items = XDocument.Load(HttpContext.Current.Server.MapPath("_Database/DBUpdates.xml")).Descendants("update").Select(Function(u) u.Attribute("ver").Value)
        Catch
            ' If the list cannot be loaded, the method returns without running any update and also
            ' skips the blank-database setting at the end.
            Exit Sub
        End Try

        For Each itm As String In items

            If currentVersion = itm Then
                currentVerOffset = True
            End If

            ' The second test keeps the matching entry itself from running again; only entries
            ' after the match are applied.
            If currentVerOffset = True And currentVersion <> itm Then
                ' The script file is named after the version string, as in SQLServer/8.5.0.12.sql.
                If File.Exists(HttpContext.Current.Server.MapPath("_Database/SQLServer/" & itm & ".sql")) Then
                    Dim upgradeSql = File.ReadAllText(HttpContext.Current.Server.MapPath("_Database/SQLServer/" & itm & ".sql"))
                    Dim err As String = Dal.DataService.Instance.ExecuteSQLScript(dbconn, upgradeSql)
                    If err.Length > 0 Then
                        EventLogController.Log("Database Upgrade Error " & itm & ":" & vbCrLf & vbCrLf & err,
                                                         EventLevel.Errored)
                    End If
                    EventLogController.Log("Database Upgrade " & itm & " Completed",
                                                     EventLevel.Information)
                Else
                    ' A missing script ends the whole upgrade at that version, so later scripts,
                    ' this version's post step and the blank-database setting are all skipped.
                    Exit Sub
                End If

                If itm = "8.0.0.2" Then
                    UpgradePost08000002()
                ElseIf (itm = "8.1.0") Then
                    UpgradePost08010000()
                ElseIf (itm = "8.5.0.12") Then
                    UpgradePost08050012()
                ElseIf (itm = "8.6.0.4") Then
                    UpgradePost08060004()
                ElseIf (itm = "8.6.0.12") Then
                    UpgradePost08060012()
                ElseIf (itm = "8.7.1.0") Then
                    UpgradePost08070100()
                End If
            End If
        Next

        If (isBlankDb) Then
            ' Takes the first business unit returned, so a new database must hold at least one
            ' after the create and upgrade scripts, or this indexing throws.
            Dim user = BusinessUnitController.GetBusinessUnits()(0)
            GlobalOptionsController.UpdateInvalidPasswordAttempts(5, user.BusinessUnitGuid)
        End If
    End Sub

    Private Shared Sub UpgradePost08000002()
        ' Configuration is resolved through the service locator rather than passed in, so a
        ' container must be registered before this runs.
        Dim configuration = ServiceLocator.Current.GetInstance(Of IConfigurationRoot)()
        Dim produceUrl = configuration("AppSettings:ProduceURL")
        ' A missing setting is stored as an empty string rather than leaving PRODUCER_URL
        ' untouched.
        If produceUrl Is Nothing Then
            produceUrl = ""
        End If
        Using conn As New SqlConnection(ApplicationSettings.SqlConn)

            conn.Open()

            Dim cmd As SqlCommand

            cmd = New SqlCommand("UPDATE Global_Options SET OptionValue=@OptionValue WHERE OptionCode='PRODUCER_URL';", conn)
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@OptionValue", produceUrl)
            cmd.ExecuteNonQuery()

            Try
                ' The Producer settings file is looked for in a sibling folder of this site's
                ' root. When that file is absent, DIRECTOR_URL keeps its current value.
                If File.Exists(HttpContext.Current.Server.MapPath(".") & "/../Producer/appsettings.json") Then
                    ' The nested indexers read AppSettings then ManageURL from the JSON. A missing
                    ' section or a parse failure ends up in the empty Catch below, so the step
                    ' still completes.
                    Dim directorUrl As String = JObject.Parse(System.IO.File.ReadAllText(HttpContext.Current.Server.MapPath(".") & "/../Producer/appsettings.json"))("AppSettings")("ManageURL")

                    If directorUrl IsNot Nothing Then
                        cmd = New SqlCommand("UPDATE Global_Options SET OptionValue=@OptionValue WHERE OptionCode='DIRECTOR_URL';", conn)
                        cmd.CommandType = CommandType.Text
                        cmd.Parameters.AddWithValue("@OptionValue", directorUrl)
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Catch ex As Exception

            End Try

        End Using

        EventLogController.Log("Database Upgrade Post-8.0.0.2 Completed",
                            EventLevel.Information)
    End Sub

    Private Shared Sub UpgradePost08010000()
        Try
            Using conn As New SqlConnection(ApplicationSettings.SqlConn)

                conn.Open()

                Dim cmd As SqlCommand

                ' Every business unit gets the same defaults, because these updates have no WHERE
                ' clause. The values come from the culture of the thread running the upgrade.
                If CultureInfo.CurrentCulture IsNot Nothing Then
                    cmd = New SqlCommand("UPDATE Business_Unit SET DefaultCulture=@CultureID;", conn)
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@CultureID", CultureInfo.CurrentCulture.Name)
                    cmd.ExecuteNonQuery()

                    Dim svrCulture = LocalisationHelper.SupportedUICultures
                    Dim uiCultureID As String

                    ' Falls back to "en" when the server culture is not one of the supported UI
                    ' cultures. For example, a current culture of fr-FR that is not in the list
                    ' gives a DefaultLanguage of en.
                    If svrCulture.Contains(CultureInfo.CurrentCulture) Then
                        uiCultureID = CultureInfo.CurrentCulture.Name
                    Else
                        uiCultureID = "en"
                    End If

                    cmd = New SqlCommand("UPDATE Business_Unit SET DefaultLanguage=@CultureID;", conn)
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@CultureID", uiCultureID)
                    cmd.ExecuteNonQuery()
                End If

                'Update answer files
                cmd = New SqlCommand("SELECT AnswerFile_ID, RunDate FROM Answer_File;", conn)
                cmd.CommandType = CommandType.Text
                ' A timeout of 0 removes the command time limit, so large tables are not cut off
                ' while they are read.
                cmd.CommandTimeout = 0
                Dim da As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                ' All rows are loaded into memory first, and the single update command then reuses
                ' one open connection with its parameters refilled for each row.
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Answer_File SET RunDate=@RunDate WHERE AnswerFile_ID=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param As SqlParameter
                param = New SqlParameter("@RunDate", SqlDbType.DateTime)
                Dim paramID As SqlParameter
                paramID = New SqlParameter("@ID", SqlDbType.Int)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    If row("RunDate") IsNot DBNull.Value Then
                        ' DateTime values read from SQL carry an unspecified kind, which
                        ' ToUniversalTime treats as server local time. For example, 10:00 on a
                        ' UTC+2 server is stored back as 08:00.
                        param.Value = CDate(row("RunDate")).ToUniversalTime()
                        ' Rows with a null RunDate are left as they are.
                        paramID.Value = CInt(row("AnswerFile_ID"))
                        cmd.ExecuteNonQuery()
                    End If
                Next

                'Update content item
                cmd = New SqlCommand("SELECT ContentItem_Guid, ExpiryDate FROM Content_Item WHERE ExpiryDate IS NOT NULL;", conn)
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 0
                da = New SqlDataAdapter(cmd)
                ds = New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Content_Item SET ExpiryDate=@ExpiryDate WHERE ContentItem_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                param = New SqlParameter("@ExpiryDate", SqlDbType.DateTime)
                paramID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    If row("ExpiryDate") IsNot DBNull.Value Then
                        ' Here the conversion goes the other way: ToLocalTime treats the stored
                        ' value as UTC, so 08:00 on a UTC+2 server becomes 10:00.
                        param.Value = CDate(row("ExpiryDate")).ToLocalTime()
                        paramID.Value = If(row("ContentItem_Guid"), Guid.Empty)
                        cmd.ExecuteNonQuery()
                    End If
                Next

                'Update Template_Group
                cmd = New SqlCommand("SELECT Template_Group_Guid, PublishStartDate, PublishFinishDate FROM Template_Group WHERE PublishStartDate IS NOT NULL OR PublishFinishDate IS NOT NULL;", conn)
                ' The SELECT keeps rows where either date is set, so each update below writes back
                ' both columns and passes a null date through as DBNull.
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 0
                da = New SqlDataAdapter(cmd)
                ds = New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Template_Group SET PublishStartDate=@PublishStartDate, PublishFinishDate=@PublishFinishDate WHERE Template_Group_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param2 As SqlParameter
                param = New SqlParameter("@PublishStartDate", SqlDbType.DateTime)
                param2 = New SqlParameter("@PublishFinishDate", SqlDbType.DateTime)
                paramID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(param2)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    If row("PublishStartDate") IsNot DBNull.Value Then
                        param.Value = CDate(row("PublishStartDate")).ToLocalTime()
                    Else
                        param.Value = DBNull.Value
                    End If
                    If row("PublishFinishDate") IsNot DBNull.Value Then
                        param2.Value = CDate(row("PublishFinishDate")).ToLocalTime()
                    Else
                        param2.Value = DBNull.Value
                    End If
                    ' Every selected row is updated, even one where only one of the two dates was
                    ' present.
                    paramID.Value = If(row("Template_Group_Guid"), Guid.Empty)
                    cmd.ExecuteNonQuery()

                Next

                'Update Template_Log
                cmd = New SqlCommand("SELECT Log_Guid, DateTime_Start, DateTime_Finish FROM Template_Log;", conn)
                ' Log rows with no start time are skipped entirely, while a missing finish time is
                ' written back as null alongside a converted start.
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 0
                da = New SqlDataAdapter(cmd)
                ds = New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Template_Log SET DateTime_Start=@DateTime_Start, DateTime_Finish=@DateTime_Finish WHERE Log_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                param = New SqlParameter("@DateTime_Start", SqlDbType.DateTime)
                param2 = New SqlParameter("@DateTime_Finish", SqlDbType.DateTime)
                paramID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(param2)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    If row("DateTime_Start") IsNot DBNull.Value Then
                        param.Value = CDate(row("DateTime_Start")).ToUniversalTime()
                        If row("DateTime_Finish") IsNot DBNull.Value Then
                            param2.Value = CDate(row("DateTime_Finish")).ToUniversalTime()
                        Else
                            param2.Value = DBNull.Value
                        End If
                        paramID.Value = If(row("Log_Guid"), Guid.Empty)
                        cmd.ExecuteNonQuery()
                    End If
                Next

                conn.Close()
            End Using

        Catch ex As Exception
            ' Errors in this step are logged but not rethrown, so the upgrade carries on to later
            ' versions and the "Completed" entry below is still written.
            EventLogController.Log("Database Upgrade Error Post-8.1.0:" & vbCrLf & vbCrLf & ex.ToString(), EventLevel.Errored)
        End Try

        EventLogController.Log("Database Upgrade Post-8.1.0 Completed",
                            EventLevel.Information)
    End Sub

    Private Shared Sub UpgradePost08050012()
        Try
            ' Tenant keys are rotated below. The encrypted stores are decrypted before the new
            ' keys are written and encrypted again afterwards, with the EncryptData option
            ' switched off and then back on around the rotation. Keep that order if this step
            ' changes.
            Dim encryptData As Boolean = GlobalOptionsController.GetEncryptData(False)
            If encryptData Then
                'Decrypt answer files
                GlobalOptionsController.UpdateEncryptData(False)
                AnswerFileController.DecryptAnswerFiles08050012(False)
                'Decrypt project log
                AsyncHelper.RunSync(Function() ProjectLogController.DecryptProjectLogAsync(Nothing, Nothing, False))

                'Decrypt task list state
                Dim taskListStateService As New TaskListStateService()
                ' AsyncHelper.RunSync above blocks until the asynchronous project log pass
                ' finishes, so the steps run strictly one after another.
                taskListStateService.DecryptTasks(False)

                'Decrypt definitions
                ProjectController.DecryptProjectDefinitions(False)
            End If


            Using conn As New SqlConnection(ApplicationSettings.SqlConn)

                conn.Open()

                Dim cmd As SqlCommand

                'Update Business Unit
                cmd = New SqlCommand("SELECT Business_Unit_Guid FROM Business_Unit;", conn)
                ' Every business unit receives a fresh key here, replacing any existing one.
                cmd.CommandType = CommandType.Text
                Dim da As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Business_Unit SET TenantKey=@TenantKey WHERE Business_Unit_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param As SqlParameter
                ' A new crypto GUID string is passed through AppEncrypt and stored as binary of up
                ' to 50 bytes.
                param = New SqlParameter("@TenantKey", SqlDbType.VarBinary, 50)
                Dim paramID As SqlParameter
                paramID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    param.Value = Talrarix.Encryption.Security.AppEncrypt(GeneralFunctions.GenerateCryptoGuid.ToString)
                    paramID.Value = If(row("Business_Unit_Guid"), Guid.Empty)
                    cmd.ExecuteNonQuery()
                Next

            End Using

            If encryptData Then
                'Encrypt answer files
                GlobalOptionsController.UpdateEncryptData(True)
                ' Runs only when encryption was on before the step, so a database that was not
                ' encrypted stays unencrypted.
                AnswerFileController.EncryptAnswerFiles08050012()
                'Encrypt project log
                AsyncHelper.RunSync(Function() ProjectLogController.EncryptProjectLogAsync(Nothing, Nothing))

                'Encrypt task list state
                Dim taskListStateService As New TaskListStateService()
                taskListStateService.EncryptTasks()

                'Encrypt definitions
                ProjectController.EncryptProjectDefinitions()
            End If
        Catch ex As Exception
            EventLogController.Log("Database Upgrade Error Post-8.5.0.12:" & vbCrLf & vbCrLf & ex.ToString(), EventLevel.Errored)
            ' Rethrowing leaves DatabaseUpdate without a handler, so the upgrade stops here and
            ' later versions are not applied.
            Throw
        End Try

        EventLogController.Log("Database Upgrade Post-8.5.0.12 Completed",
                            EventLevel.Information)
    End Sub

    Private Shared Sub UpgradePost08060004()
        Try

            ' Placeholder: must be replaced with the 24-byte legacy key
            Dim passwordKey() As Byte = System.Text.Encoding.ASCII.GetBytes("REPLACE_WITH_LEGACY_KEY!")
            ' TripleDES works on 8-byte blocks, so its IV is eight bytes. The same IV and key are
            ' used for every row.
            Dim initVector() As Byte = {8, 7, 6, 5, 4, 3, 2, 1}

            Using conn As New SqlConnection(ApplicationSettings.SqlConn)

                conn.Open()

                Dim cmd As SqlCommand

                'Update Data Services
                cmd = New SqlCommand("SELECT ds.Data_Service_Guid, ds.Connection_String, ds.PasswordHash, ds.Username, bu.TenantKey FROM Data_Service ds INNER JOIN Business_Unit bu ON ds.Business_Unit_Guid = bu.Business_Unit_Guid;", conn)
                ' The inner join means a data service whose business unit does not exist is not
                ' selected and keeps its old values.
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 0
                Dim da As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Data_Service SET Connection_String=@Connection_String, PasswordHash=@PasswordHash, Username=@Username WHERE Data_Service_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param_conn As New SqlParameter("@Connection_String", SqlDbType.NVarChar, -1)
                Dim param_password As New SqlParameter("@PasswordHash", SqlDbType.VarChar, 1000)
                Dim param_user As New SqlParameter("@Username", SqlDbType.NVarChar, 100)
                Dim paramID As New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param_conn)
                cmd.Parameters.Add(param_password)
                cmd.Parameters.Add(param_user)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    ' Each row's tenant key is stored app-encrypted and is unwrapped here before
                    ' it is used to encrypt that data service's fields.
                    Dim tenantKey As String = Talrarix.Encryption.Security.AppDecrypt(row("TenantKey"))

                    'Connection String
                    If Not row("Connection_String") Is DBNull.Value Then
                        ' The connection string and username are taken as stored text, while the
                        ' password is first decoded with the old TripleDES routine. All three are
                        ' then encrypted with the tenant key and stored as Base64.
                        param_conn.Value = Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(row("Connection_String").ToString(), tenantKey))
                    Else
                        param_conn.Value = DBNull.Value
                    End If

                    'Password
                    If Not row("PasswordHash") Is DBNull.Value Then
                        ' An empty stored hash decrypts to an empty string, which is then
                        ' encrypted like any other value.
                        Dim plainPassword As String = OldDecrypt(row("PasswordHash").ToString(), passwordKey, initVector)
                        param_password.Value = Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(plainPassword, tenantKey))
                    Else
                        param_password.Value = DBNull.Value
                    End If

                    'Username
                    If Not row("Username") Is DBNull.Value Then
                        param_user.Value = Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(row("Username").ToString(), tenantKey))
                    Else
                        param_user.Value = DBNull.Value
                    End If
                    paramID.Value = If(row("Data_Service_Guid"), Guid.Empty)
                    ' The version loop runs this step only when the database crosses 8.6.0.4.
                    ' Running it again would encrypt values that are already encrypted a second
                    ' time.
                    cmd.ExecuteNonQuery()
                Next

            End Using

        Catch ex As Exception
            EventLogController.Log("Database Upgrade Error Post-8.6.0.4:" & vbCrLf & vbCrLf & ex.ToString(), EventLevel.Errored)
            Throw
        End Try

        EventLogController.Log("Database Upgrade Post-8.6.0.4 Completed",
                            EventLevel.Information)
    End Sub

    Private Shared Sub UpgradePost08060012()
        Try
            Using conn As New SqlConnection(ApplicationSettings.SqlConn)

                conn.Open()

                Dim cmd As SqlCommand

                'Update BusinessUnit
                cmd = New SqlCommand("SELECT Business_Unit_Guid FROM Business_Unit WHERE TenantKey IS NULL;", conn)
                ' Only business units without a key are given one, so existing keys, and the data
                ' encrypted with them, are kept. Running the step twice changes nothing.
                cmd.CommandType = CommandType.Text
                Dim da As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Business_Unit SET TenantKey=@TenantKey WHERE Business_Unit_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param As SqlParameter
                param = New SqlParameter("@TenantKey", SqlDbType.VarBinary, 50)
                Dim paramID As SqlParameter
                paramID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    param.Value = Talrarix.Encryption.Security.AppEncrypt(GeneralFunctions.GenerateCryptoGuid.ToString)
                    paramID.Value = If(row("Business_Unit_Guid"), Guid.Empty)
                    cmd.ExecuteNonQuery()
                Next

            End Using

        Catch ex As Exception
            EventLogController.Log("Database Upgrade Error Post-8.6.0.12:" & vbCrLf & vbCrLf & ex.ToString(), EventLevel.Errored)
            Throw
        End Try

        EventLogController.Log("Database Upgrade Post-8.6.0.12 Completed",
                            EventLevel.Information)
    End Sub

    ''' <summary>
    ''' In Visual Basic, = treats a Nothing string as equal to "", so both a null and an empty input
    ''' return "" without decoding.
    ''' </summary>
    Private Shared Function OldDecrypt(ByVal text As String, key As Byte(), IV As Byte()) As String
        If text = "" Then
            Return ""
        Else
            ' The input must be valid Base64, or FromBase64String throws a FormatException that
            ' reaches the caller's Catch block.
            Dim cipher As Byte() = Convert.FromBase64String(text)
            Using des As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider
                Using desdencrypt As ICryptoTransform = des.CreateDecryptor(key, IV)
                    Dim plainByte As Byte() = OldTransform(cipher, desdencrypt)
                    Return System.Text.Encoding.UTF8.GetString(plainByte)
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' The input is written through the transform into a memory stream, and the bytes are then
    ''' copied out as an array.
    ''' </summary>
    Private Shared Function OldTransform(ByVal input As Byte(), ByVal cryptoTransform As ICryptoTransform) As Byte()
        Dim memStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim cryptoStream As CryptoStream = New CryptoStream(memStream, cryptoTransform, CryptoStreamMode.Write)
        cryptoStream.Write(input, 0, input.Length)
        ' FlushFinalBlock processes the last block and strips the padding, so the result is the
        ' plaintext length. For example, an 8-byte cipher block holding a 5-byte value gives a
        ' 5-byte array.
        cryptoStream.FlushFinalBlock()
        memStream.Position = 0
        ' The array is sized from the stream length after the flush; VB array bounds are
        ' inclusive, hence the minus one.
        Dim result(CInt(memStream.Length) - 1) As Byte
        memStream.Read(result, 0, result.Length)
        memStream.Close()
        cryptoStream.Close()
        Return result
    End Function

    Private Shared Sub UpgradePost08070100()
        Try
            Using conn As New SqlConnection(ApplicationSettings.SqlConn)

                conn.Open()

                Dim cmd As SqlCommand

                'Update Data Services
                cmd = New SqlCommand("SELECT ds.Data_Service_Guid, ds.Connection_String, bu.TenantKey " &
                    "FROM Data_Service ds INNER JOIN Business_Unit bu ON ds.Business_Unit_Guid = bu.Business_Unit_Guid " &
                    "WHERE ds.Provider_Name = 'XML';", conn)
                ' Only data services whose provider name is exactly XML are changed.
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 0
                Dim da As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                da.Fill(ds, "Update")

                cmd = New SqlCommand("UPDATE Data_Service SET Connection_String=@Connection_String WHERE Data_Service_Guid=@ID;", conn)
                cmd.CommandType = CommandType.Text
                Dim param_conn As New SqlParameter("@Connection_String", SqlDbType.NVarChar, -1)
                Dim paramID As New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                cmd.Parameters.Add(param_conn)
                cmd.Parameters.Add(paramID)
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim tenantKey As String = Talrarix.Encryption.Security.AppDecrypt(row("TenantKey"))

                    'Connection String
                    If Not row("Connection_String") Is DBNull.Value Then
                        Dim connStr As String = Talrarix.Encryption.Security.Decrypt(Convert.FromBase64String(row("Connection_String").ToString()), tenantKey)
                        If Not String.IsNullOrEmpty(connStr) Then
                            ' A separator is added only when one is missing. For example,
                            ' file=a.xml becomes file=a.xml;legacyAttributes=1, while file=a.xml;
                            ' gains only the attribute.
                            If Not connStr.EndsWith(";", StringComparison.Ordinal) Then
                                connStr += ";"
                            End If

                            ' An empty decrypted string is left empty but is still encrypted and
                            ' written back.
                            connStr += "legacyAttributes=1"
                        End If
                        param_conn.Value = Convert.ToBase64String(Talrarix.Encryption.Security.Encrypt(connStr, tenantKey))
                    Else
                        param_conn.Value = DBNull.Value
                    End If

                    paramID.Value = If(row("Data_Service_Guid"), Guid.Empty)
                    cmd.ExecuteNonQuery()
                Next

            End Using

        Catch ex As Exception
            EventLogController.Log("Database Upgrade Error Post-8.7.1.0:" & vbCrLf & vbCrLf & ex.ToString(), EventLevel.Errored)
            ' Like the other later post steps, an error here is logged and rethrown, which halts
            ' the remaining upgrade.
            Throw
        End Try

        EventLogController.Log("Database Upgrade Post-8.7.1.0 Completed",
                            EventLevel.Information)
    End Sub

End Class
