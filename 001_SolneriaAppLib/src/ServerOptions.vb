' Holds fixed server settings (hosts, database names, folder paths and encrypted credential
' strings) and the shared helpers that turn them into connection strings, FTP and cloud clients,
' mail sends, unzipped files and lookups against the IBM and SQL Server tables. Each encrypted
' constant is decrypted through CCrypt.Decrypt every time a getter or builder runs, and nothing
' decrypted is cached. Higher helpers chain the lower ones: GetRemoteFilesWorker picks FTP or
' cloud parameters built from those getters, and SendRemoteFileToClientToDownload pairs that
' worker with GetRemoteFolderpath to upload a file as .tmp and then rename it to .zip. Most
' methods catch any failure, add their arguments to the caught exception's Data, and throw a new
' Exception built from xGetExceptionInfo, while SendSmtpMail returns that text instead of
' throwing. Many path constants are joined to SqlServerConnServer at compile time, so changing
' that one constant moves all of them.
Imports Solneria.CryptLib
Imports Solneria.XcZipLib
Imports Solneria.DbLib
Imports Solneria.AzCloudLib
Imports Solneria.ExtensionLib
Imports Solneria.SmtpLib
Imports Solneria.ExpayLib
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports FtpLib.Utilities
Imports Outlook = Microsoft.Office.Interop.Outlook


''' <summary>
''' Options relevant to Express Payroll or Output.
''' </summary>
''' <remarks></remarks>
Public Class ServerOptions
    Public Const ServerDomain As String = "CORPDOMAIN"

#Region "InHouse Options"

    ''' <summary>
    ''' Joined to SqlServerConnServer at compile time; VB lets a constant refer to another constant
    ''' declared further down the class, so the order of declarations does not matter.
    ''' </summary>
    Public Const DeliveryFolderpathInHouse As String = "\\" & SqlServerConnServer & "\DataIn\Working\Logs"

#End Region

#Region "Smtp Connection Options"

    ''' <summary>
    ''' These three encrypted values are decrypted only inside SendSmtpMail, once per send, and are
    ''' never stored in plain form.
    ''' </summary>
    Public Const SmtpHostIPEnc As String = "wAYN7vPeSl4E9RGlfp+24RBRsqgH1I7Q"
    Public Const SmtpUserEnc As String = "OklhWjdTcd/fCs3y1OBREcFYH60T/e6Z"
    Public Const SmtpPwdEnc As String = "E5RSGsb3NKBpQDS4XQ1o7g=="

    Public Const SmtpSendEmailFrom As String = "datain@company.example"
    ''' <summary>
    ''' Holds two addresses joined by a semicolon, which is also the separator that SendOutlookEmail
    ''' splits pv_To on.
    ''' </summary>
    Public Const SmtpSendEmailTo As String = "jdoe@company.example;asmith@company.example"

    Public Const SmtpPort As Integer = 587 'Support port 25 or 587 (SSL encrypted)
    ''' <summary>
    ''' 12 × 60 × 1000 = 720,000, which is twelve minutes if CSmtpMail reads it as milliseconds.
    ''' </summary>
    Public Const SmtpTimeout As Integer = 12 * 60 * 1000
    ''' <summary>
    ''' Decimal 20,000,000 bytes, about 19.07 MiB, not a binary 20 MB.
    ''' </summary>
    Public Const SmtpMaxAttachmentSizeBytes As Long = 20000000

    ''' <summary>
    ''' Returns an empty string on success and the xGetExceptionInfo text on any failure, so callers
    ''' test the result and do not catch. The create and send steps sit in separate Try blocks so
    ''' that each can add its own "Info" entry to the exception's Data, which shows which stage
    ''' failed.
    ''' </summary>
    Public Shared Function SendSmtpMail(pv_Subject As String, pv_Body As String, pv_From As String, pv_To As String, pv_IsBodyHtml As Boolean, pv_AttachmentFilepaths() As String) As String
        Dim strReturnValue As String = ""
        Try
            Dim objMailMsg As System.Net.Mail.MailMessage = Nothing
            Try
                ' If building the message throws, objMailMsg stays Nothing and the send block
                ' below never runs, so there is nothing to dispose.
                objMailMsg = CSmtpMail.CreatMailMsg(pv_Subject, pv_Body, pv_From, pv_To, pv_IsBodyHtml, pv_AttachmentFilepaths)
            Catch exCreate As Exception
                exCreate.Data.Add("Info", "Error creating MailMessage object.")
                Throw exCreate
            End Try
            Try
                ' Host, user and password are decrypted immediately before the send, which means
                ' three Decrypt calls for every message.
                CSmtpMail.SendMailMsgViaSmtpOffice365(Solneria.CryptLib.CCrypt.Decrypt(SmtpHostIPEnc), Solneria.CryptLib.CCrypt.Decrypt(SmtpUserEnc), Solneria.CryptLib.CCrypt.Decrypt(SmtpPwdEnc), SmtpPort, SmtpTimeout, objMailMsg)
            Catch exSend As Exception
                exSend.Data.Add("Info", "Error sending MailMessage object.")
                Throw exSend
            Finally
                If objMailMsg IsNot Nothing Then
                    objMailMsg.Dispose()
                End If
                objMailMsg = Nothing
            End Try
        Catch ex As Exception
            ' Every failure from either stage ends up here and is turned into the return value
            ' instead of propagating.
            strReturnValue = xGetExceptionInfo(ex, "")
        End Try
        Return strReturnValue
    End Function

#End Region

#Region "Xceed Zip Options"

    Public Const PdfSecLicenseEnc As String = "Gwijr0NsGmIAoCM+1ZrN48e5khwiqMej"

    Public Const ZipLicenseEnc As String = "qPGptlDptSuJVaUYpQHiyXoJSOYsrLO8o8gEqzYWOmZpQDS4XQ1o7g=="

    ''' <summary>
    ''' Decrypted again on each call; UnzipExpayFile fetches it once for every archive it extracts.
    ''' </summary>
    Public Shared Function GetXceedZipLicense() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(ZipLicenseEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetXceedZipLicense: decrypt on each call and wrap any failure in a new
    ''' Exception.
    ''' </summary>
    Public Shared Function GetPdfSecurityLicense() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(PdfSecLicenseEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

#End Region

#Region "FtpLib Options"

    Public Const FtpHostIPEnc As String = "nOb8aFkjlljDXGeRJ7jMuQ=="
    Public Const FtpUserEnc As String = "nOQFygjOZVQ="
    Public Const FtpPwdEnc As String = "1Sir2i2UXhQ="
    ''' <summary>
    ''' GetRemoteFolderpath returns this root for every FTP operation and file category.
    ''' </summary>
    Public Const FtpHomeFolder As String = "/"

    Public Shared Function GetExpayFtpHostName() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(FtpHostIPEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Shared Function GetExpayFtpUser() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(FtpUserEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Shared Function GetExpayFtpPwd() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(FtpPwdEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Shared Function GetExpayFtpHostConnString() As String
        Try
            Return String.Format("ftp://{0}", GetExpayFtpHostName())
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ''' <summary>
    ''' Builds a new client on every call from the decrypted host, user and password.
    ''' pv_boolKeepAlive is passed straight to FTPclient, and the caller owns the returned object.
    ''' </summary>
    Public Shared Function GetExpayFtpClient(pv_boolKeepAlive As Boolean) As FTP.FTPclient
        Dim objFtpClient As FTP.FTPclient = Nothing
        Try
            objFtpClient = New FTP.FTPclient(GetExpayFtpHostConnString(), GetExpayFtpUser(), GetExpayFtpPwd(), pv_boolKeepAlive)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objFtpClient
    End Function

#End Region

#Region "Azure Cloud Options"

    Public Const AzCloudAcctNameEnc As String = "M5L5Kw0mFZZkJftZGwsoyQ=="
    Public Const AzCloudAcctKeyEnc As String = "KhGxFopDW/OnikVIJmk0bfQxfWY2dGOKPkwK1L4QAzvcHaG6cXJPd0gHiPqAjQXZWQsdlls40tpnzhf+aFhemSahUlve2kr10/gQNDRKv5/pBxKxt2UMB2lANLhdDWju"
    ''' <summary>
    ''' The container that GetRemoteFilesWorkerParmsAzCloud passes to the cloud worker.
    ''' </summary>
    Public Const AzCloudContainerExpayDb As String = "expay-db"
    Public Const AzCloudContainerFromClient As String = "from-client"
    ''' <summary>
    ''' Download uses one folder for each file category and upload uses a single folder;
    ''' GetRemoteFolderpath chooses among these three.
    ''' </summary>
    Public Const AzCloudFolder_Download_Expay As String = "download"
    Public Const AzCloudFolder_Download_RptVwr As String = "RptVwr"
    Public Const AzCloudFolder_Upload_Expay As String = "upload"
    Public Const AzCloudFolder_Logs As String = "logs"

#End Region

#Region "SqlServer Options"

    ''' <summary>
    ''' Host part of every SQL Server connection string and the root of most UNC folder constants in
    ''' this class.
    ''' </summary>
    Public Const SqlServerConnServer As String = "appserver01.example"
    Public Const SqlServerConnUidEnc As String = "iWYNNMGpmn0="
    Public Const SqlServerConnPwdEnc As String = "Ba300Xw/ohvje27koMunyg=="

    ''' <summary>
    ''' Has the same value as SqlServerDbPCInput, so either name points GetSqlServerConnString at
    ''' the same database.
    ''' </summary>
    Public Const SqlServerDbMaster As String = "PCInput"
    Public Const SqlServerDbPCInput As String = "PCInput"
    Public Const SqlServerDbPCInputImp As String = "PCInput_Imp"
    Public Const SqlServerDbPCInputTxn As String = "PCInput_Txn"
    Public Const SqlServerDbPCInputTxnHist As String = "PCInput_Txn_History"
    Public Const SqlServerDbPCArchive As String = "PCArchive"
    Public Const SqlServerDbPCArchiveImp As String = "PCArchive_Imp"

    Public Const SqlServerDbSolneriaProd As String = "SOLNERIA_Prod"
    Public Const SqlServerDbBilling As String = "Billing_Production"

    ''' <summary>
    ''' Used as seconds: ProcessExpaySchemaChanges assigns it straight to CommandTimeout, and
    ''' GetSqlTimeOut wraps it in a 90-second TimeSpan.
    ''' </summary>
    Public Const SqlTimeoutInSeconds As Integer = 90

    Public Shared Function GetSqlTimeOut() As TimeSpan
        Return TimeSpan.FromSeconds(SqlTimeoutInSeconds)
    End Function

#End Region

#Region "Sql Server Ibm Linked Server Options (not needed for new Solneria.DbLib.MyIbmConn Class)"

    ''' <summary>
    ''' These two constants form the first two parts of the four-part names built by
    ''' GetSqlIbmLinkedTableName.
    ''' </summary>
    Public Const SqlServerIbmLinkedServer As String = "AS400_814"
    Public Const SqlServerIbmLinkedSerialNo As String = "S7811E7X"

    ''' <summary>
    ''' The format ends with ";", so the optional key can be appended without adding a separator.
    ''' Example: "PCInput" with True gives
    ''' "Server=&lt;server&gt;;Database=PCInput;Uid=&lt;uid&gt;;Pwd=&lt;pwd&gt;;MultipleActiveResultSets=True";
    ''' with False the string ends at "Pwd=&lt;pwd&gt;;".
    ''' </summary>
    Public Shared Function GetSqlServerConnString(pv_SqlServerDb As String, pv_MultipleActiveResultSets As Boolean) As String
        Dim strReturnValue As String = ""
        Dim strConnString As String = ""
        Try
            strConnString = "Server={0};Database={1};Uid={2};Pwd={3};"
            strReturnValue = String.Format(strConnString, SqlServerConnServer, pv_SqlServerDb, Solneria.CryptLib.CCrypt.Decrypt(SqlServerConnUidEnc), Solneria.CryptLib.CCrypt.Decrypt(SqlServerConnPwdEnc))
            If pv_MultipleActiveResultSets = True Then
                strReturnValue += "MultipleActiveResultSets=True"
            End If
        Catch ex As Exception
            ex.Data.Add("pv_SqlServerDb", pv_SqlServerDb)
            ex.Data.Add("pv_MultipleActiveResultSets", pv_MultipleActiveResultSets)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    Public Shared Function GetSqlIbmLinkedTableName(pv_IbmLib As String, pv_IbmTableName As String) As String
        Dim strReturnValue As String = ""
        Try
            ' Chr(34) is a double quote, so the table name becomes a quoted identifier and a dot
            ' inside it stays part of one name. Example: RLPAYDTA and "PR.EMAIL" give
            ' SqlServerIbmLinkedServer.[SqlServerIbmLinkedSerialNo].RLPAYDTA."PR.EMAIL".
            strReturnValue = String.Format("{0}.[{1}].{2}.{3}{4}{3}", SqlServerIbmLinkedServer, SqlServerIbmLinkedSerialNo, pv_IbmLib, Chr(34), pv_IbmTableName)
        Catch ex As Exception
            ex.Data.Add("pv_IbmTableName", pv_IbmTableName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

#End Region

#Region "Azure Cloud Blob Methods"

    ''' <summary>
    ''' Every cloud client, container and remote-files worker in this class gets its connection
    ''' string here, so the config entry redirects all of them together.
    ''' </summary>
    Public Shared Function GetAzCloudConnStringSolneria() As String
        Dim strReturnValue As String = ""
        Try
            ' A connection string named AzCloudSolneria in the application's config file (for
            ' example UseDevelopmentStorage=true) is used as it is, and nothing is decrypted.
            Dim objSetting As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("AzCloudSolneria")
            If objSetting IsNot Nothing Then Return objSetting.ConnectionString
            ' Otherwise the account name and key are decrypted on every call.
            strReturnValue = AzCloudClient.GetStorageConnString(Solneria.CryptLib.CCrypt.Decrypt(AzCloudAcctNameEnc), Solneria.CryptLib.CCrypt.Decrypt(AzCloudAcctKeyEnc))
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Creates a new client on every call; nothing is pooled or kept between calls.
    ''' </summary>
    Public Shared Function GetAzCloudClientSolneria() As AzCloudClient
        Dim objClient As AzCloudClient = Nothing
        Try
            objClient = New AzCloudClient(GetAzCloudConnStringSolneria())
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objClient
    End Function

    ''' <summary>
    ''' Builds a new client each time and asks it for the named container; no check is made here
    ''' that the container exists.
    ''' </summary>
    Public Shared Function GetAzCloudContainerExpay(pv_ContainerName As String) As AzCloudContainer
        Dim objContainer As AzCloudContainer = Nothing
        Try
            Dim objClient As AzCloudClient = GetAzCloudClientSolneria()
            objContainer = objClient.GetContainer(pv_ContainerName)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objContainer
    End Function

#End Region

#Region "Ibm Server Options"

    Public Const IbmConnDataSource As String = "192.168.16.55"
    Public Const IbmConnUserIdEnc As String = "9SA1rhJVwcNpQDS4XQ1o7g=="
    Public Const IbmConnPwdEnc As String = "35rkxTWG9RWVoBsSKQVImg=="

    Public Const IbmConnLibProd As String = "RLPAYDTA"
    Public Const IbmConnLibTest As String = "RLTSTDTA"
    Public Const IbmConnLibExpay As String = "RLTSTDTAX1" 'This library was copied directly and then re-added to Billcd36 file (possibly other copied files). Don't need to ensure RLPAYCMN is first library.
    Public Const IbmConnLibExpayData As String = "RLEXPAYDTA" 'This is a separate data lib to separate both expay data and sql generated (logical) files from other rlpaydta or rltstdta.
    ''' <summary>
    ''' GetCheckoutFlagsLib maps each connection library to one of these two flag libraries.
    ''' </summary>
    Public Const IbmCheckoutFlagsLibTest As String = "RLTSTDTA"
    Public Const IbmCheckoutFlagsLibProd As String = "RLFLAGS"

    ''' <summary>
    ''' Ibm table that holds the client notification emails and the cloud properties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IbmEmailTable As String = "PR.EMAIL"

    ''' <summary>
    ''' Unlike most getters here, this one has no Try block, so a decryption failure reaches the
    ''' caller unwrapped.
    ''' </summary>
    Public Shared Function GetIbmConnUsr() As String
        Return Solneria.CryptLib.CCrypt.Decrypt(IbmConnUserIdEnc)
    End Function

    Public Shared Function GetIbmConnPwd() As String
        Return Solneria.CryptLib.CCrypt.Decrypt(IbmConnPwdEnc)
    End Function

    ''' <summary>
    ''' The same library is used as both the default collection and the only entry in the library
    ''' list. The naming value is the enum member's name, so IbmConnNamingTypes.Sql gives
    ''' "naming=Sql".
    ''' </summary>
    Public Shared Function GetIbmConnString(pv_IbmConnLib As String, pv_IbmConnNamingType As Solneria.DbLib.IbmConnNamingTypes) As String
        Dim strReturnValue As String = ""
        Dim strConnString As String = ""
        Try
            strConnString = "data source={0};userid={1};password={2};defaultcollection={3};librarylist={4};naming={5}"
            strReturnValue = String.Format(strConnString, IbmConnDataSource, Solneria.CryptLib.CCrypt.Decrypt(IbmConnUserIdEnc), Solneria.CryptLib.CCrypt.Decrypt(IbmConnPwdEnc), pv_IbmConnLib, pv_IbmConnLib, pv_IbmConnNamingType.ToString)
        Catch ex As Exception
            ex.Data.Add("pv_IbmConnLib", pv_IbmConnLib)
            ex.Data.Add("pv_IbmConnNamingType", pv_IbmConnNamingType)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Always uses Sql naming; callers that need another naming type must call GetIbmConnString
    ''' themselves.
    ''' </summary>
    Public Shared Function GetIbmMyConn(pv_IbmConnLib As String) As MyConnection
        Dim objConn As MyConnection = Nothing
        Try
            objConn = New MyConnection(MyProviderModes.Ibm, MyProviderDbTypes.Ibm, GetIbmConnString(pv_IbmConnLib, IbmConnNamingTypes.Sql), "", False)
        Catch ex As Exception
            ex.Data.Add("pv_IbmConnLib", pv_IbmConnLib)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objConn
    End Function

    ''' <summary>
    ''' Each value is wrapped in single quotes; unlike GetIbmConnString, no default collection or
    ''' library list is set.
    ''' </summary>
    Public Shared Function GetOledbConnStringIbm() As String
        Dim strReturnValue As String = ""
        Try
            strReturnValue = String.Format("Provider=IBMDA400;Data Source='{0}';User Id='{1}';Password='{2}'", IbmConnDataSource, Solneria.CryptLib.CCrypt.Decrypt(IbmConnUserIdEnc), Solneria.CryptLib.CCrypt.Decrypt(IbmConnPwdEnc))
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Only IbmConnLibProd and IbmConnLibTest are mapped. Any other value, IbmConnLibExpay
    ''' included, throws an ArgumentException, which is then wrapped.
    ''' </summary>
    Public Shared Function GetCheckoutFlagsLib(pv_IbmConnLib As String) As String
        Dim strReturnValue As String = ""
        Try
            Select Case pv_IbmConnLib
                Case IbmConnLibProd
                    strReturnValue = IbmCheckoutFlagsLibProd
                Case IbmConnLibTest
                    strReturnValue = IbmCheckoutFlagsLibTest
                Case Else
                    Throw New ArgumentException("Flags lib not setup for pv_IbmConnLib.")
            End Select
        Catch ex As Exception
            ex.Data.Add("pv_IbmConnLib", pv_IbmConnLib)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

#End Region

#Region "ExpayDb Options"

    Public Const Expay97DbUserIdEnc As String = "IJdODaO49iU="
    Public Const Expay97DbJetOledbPwdEnc As String = "iV3gGWXs6Fd2WPaaBaka4w=="

    Public Const ExpayDbZipPwdEnc As String = "cmmsdTsLaQydt2oyqmYtzw=="

    ''' <summary>
    ''' Derived from SqlServerDbSolneriaProd, so the table name follows the database constant.
    ''' </summary>
    Public Const ExpaySqlServerSchemaChangeTable As String = SqlServerDbSolneriaProd & ".dbo._ExpaySchemaChange"
    ''' <summary>
    ''' Spelled the same as ExpaySqlServerSchemaChangeTable, but derived from the database constant.
    ''' </summary>
    Public Const ExpaySqlServerSchemaChangeLogTable As String = SqlServerDbSolneriaProd & ".dbo._ExpaySchemaChangeLog"

    Public Const ExpayDataFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\ExpayData"
    Public Const ExpaySaveOrigFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\SaveOrig"
    Public Const ExpayDownloadLogFolderpath As String = "\\" & SqlServerConnServer & "\d$\ENV_PROD\ExpayDownload\_Download_logs"
    Public Const ExpayDownloadBackupFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\Working\EmailSend"
    Public Const ExpayUploadIncomingFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\Working\ProcessUploads\Incoming"
    Public Const ExpayUploadProcessingFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\Working\ProcessExpays"

    Public Const ExpayDbPurgeMonth As Integer = 1

    Public Const ExpayDataXferFolder As String = "\\" & SqlServerConnServer & "\d$\ENV_PROD\ExpayUpload"
    Public Const ExpayDataXferFilename As String = "DataXfer.exe"

    ''' <summary>
    ''' Hard-coded literals with the same values as the two derived constants above.
    ''' ProcessExpaySchemaChanges reads these two, so changing SqlServerDbSolneriaProd does not move
    ''' the tables it uses.
    ''' </summary>
    Public Const ExpaySchemaChangeTable As String = "SOLNERIA_Prod.dbo._ExpaySchemaChange"
    Public Const ExpaySchemaChangeLogTable As String = "SOLNERIA_Prod.dbo._ExpaySchemaChangeLog"

    Public Const ExpayDownloadTableMap As String = "SOLNERIA_Prod.DBO._S36Download2_TableMap"
    Public Const ExpayDownloadProcFix As String = "SOLNERIA_Prod.DBO.sp_S36Download2_ImportFix"
    Public Const ExpayCrtS36InputTableMap As String = "SOLNERIA_Prod.DBO._CrtS36InputTableMap"
    Public Const ExpayCrtS36InputColumnMap As String = "SOLNERIA_Prod.DBO._CrtS36InputColumnMap"
    Public Const ExpayCrtS36InputFilepath As String = "\\" & SqlServerConnServer & "\DataIn\Working\CrtS36Input2\S36Input2.txt"
    Public Const ExpayCrtS36InputLineLength As Integer = 288

    Public Const G2NExpayDbWorkFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\Working\G2N\ExpayDbs"

    ''' <summary>
    ''' No Try block: a decryption failure propagates unwrapped to GetExpayConnStrMdb, which wraps
    ''' it there.
    ''' </summary>
    Public Shared Function GetExpayMdbPwd() As String
        Return Solneria.CryptLib.CCrypt.Decrypt(Expay97DbJetOledbPwdEnc)
    End Function

    Public Shared Function GetExpayDbZipPwd() As String
        Try
            Return Solneria.CryptLib.CCrypt.Decrypt(ExpayDbZipPwdEnc)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

#End Region

#Region "ExpayDb Methods"

    ''' <summary>
    ''' Declared without an As clause, so the string comes back typed as Object; that is why
    ''' GetExpayMyConnMdb wraps the call in CStr.
    ''' </summary>
    Public Shared Function GetExpayConnStrMdb(pv_Filepath As String, pv_MultiUserMode As Boolean)
        Dim strReturnValue As String = ""
        Try
            strReturnValue = MyConnection.GetConnStrOledbMSAccessMdb(pv_Filepath, GetExpayMdbPwd(), pv_MultiUserMode)
        Catch ex As Exception
            ex.Data.Add("pv_Filepath", pv_Filepath)
            ex.Data.Add("pv_MultiUserMode", pv_MultiUserMode)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' The file path is passed to MyConnection along with the connection string, and the returned
    ''' connection belongs to the caller.
    ''' </summary>
    Public Shared Function GetExpayMyConnMdb(pv_Filepath As String, pv_MultiUserMode As Boolean) As MyConnection
        Dim objConn As MyConnection = Nothing
        Try
            Dim strConnString As String = CStr(GetExpayConnStrMdb(pv_Filepath, pv_MultiUserMode))
            objConn = New MyConnection(MyProviderModes.Oledb, MyProviderDbTypes.MSAccess, strConnString, pv_Filepath, False)
        Catch ex As Exception
            ex.Data.Add("pv_Filepath", pv_Filepath)
            ex.Data.Add("pv_MultiUserMode", pv_MultiUserMode)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objConn
    End Function

    ''' <summary>
    ''' Passes "*" in the fourth argument of GetExpayFilename, so the name becomes a wildcard
    ''' pattern for Directory.GetFiles. Wildcard matching can return extra names, so each match is
    ''' parsed again and kept only if its type is Expay and its ClientId equals pv_ClientId exactly.
    ''' Returns an empty list when nothing matches, and Nothing is never returned.
    ''' </summary>
    Public Shared Function GetExpayTransmissionFileList(pv_Folderpath As String, pv_ClientId As String) As List(Of ExpayFileInfo)
        Dim ltfiResults As List(Of ExpayFileInfo) = Nothing
        Dim objExpfi As ExpayFileInfo
        Dim strFilepaths() As String
        Dim strExpayFilenamePattern As String
        Try
            strExpayFilenamePattern = ExpayFileInfo.GetExpayFilename(ExpayFileTypes.Expay, pv_ClientId, "", "*", RptVwrXmlFileTypes.None)
            strFilepaths = Directory.GetFiles(pv_Folderpath, strExpayFilenamePattern, SearchOption.TopDirectoryOnly)
            ltfiResults = New List(Of ExpayFileInfo)
            For Each strFilepath As String In strFilepaths
                objExpfi = New ExpayFileInfo(strFilepath)
                ' Both tests are evaluated because And does not short-circuit; a file is kept only
                ' when both hold.
                If (objExpfi.ExpayFileType = ExpayFileTypes.Expay And objExpfi.ClientId = pv_ClientId) Then
                    ltfiResults.Add(objExpfi)
                End If
            Next
        Catch ex As Exception
            ex.Data.Add("pv_Folderpath", pv_Folderpath)
            ex.Data.Add("pv_ClientId", pv_ClientId)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return ltfiResults
    End Function

    ''' <summary>
    ''' Returns the file with the highest numeric TransmissionId, or Nothing when the list is empty.
    ''' Example: ids "3", "12" and "7" give 12, whereas a string comparison would pick "7". The
    ''' running maximum starts at 0, so a file whose id is 0 or negative is never chosen, and on a
    ''' tie the file found first is kept. A non-numeric id makes CInt throw, and that error is
    ''' wrapped.
    ''' </summary>
    Public Shared Function GetExpayLastTransmissionExpayFileInfo(pv_Folderpath As String, pv_ClientId As String) As ExpayFileInfo
        Dim efiReturnValue As ExpayFileInfo = Nothing
        Try
            Dim ltfi As List(Of ExpayFileInfo) = GetExpayTransmissionFileList(pv_Folderpath, pv_ClientId)
            If ltfi.Count > 0 Then
                Dim intCurrTransId As Integer = 0
                Dim intLastTransId As Integer = 0
                For Each efi As ExpayFileInfo In ltfi
                    intCurrTransId = CInt(efi.TransmissionId)
                    If intCurrTransId > intLastTransId Then
                        intLastTransId = intCurrTransId
                        efiReturnValue = efi
                    End If
                Next
            End If
        Catch ex As Exception
            ex.Data.Add("pv_Folderpath", pv_Folderpath)
            ex.Data.Add("pv_ClientId", pv_ClientId)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return efiReturnValue
    End Function

    Public Shared Function UnzipExpayFile(pv_FilepathToUnzip As String, pv_DestFolderpath As String) As ExpayFileInfo
        Dim efiReturnValue As ExpayFileInfo = Nothing
        Try
            Dim efi As New ExpayFileInfo(pv_FilepathToUnzip)
            ' The expected name of the extracted database is built from the client id alone, so it
            ' does not depend on the zip's transmission id.
            Dim strFilenameUnzipped As String = ExpayFileInfo.GetExpayFilename(ExpayFileTypes.ExpayDb, efi.ClientId, "", "", RptVwrXmlFileTypes.None)
            Dim strFilepathUnzipped As String = Path.Combine(pv_DestFolderpath, strFilenameUnzipped)
            ' Removes any earlier copy first, so a stale file cannot pass the existence check
            ' after the unzip.
            PubLib.DeleteFilepath(strFilepathUnzipped, True)
            Dim strZipLicense As String = GetXceedZipLicense()
            Dim strZipPwd As String = GetExpayDbZipPwd()
            ' Extracts the whole archive into pv_DestFolderpath. Only the database file derived
            ' above is verified and returned.
            CXcZip.UnZip(pv_FilepathToUnzip, pv_DestFolderpath, strZipLicense, strZipPwd)
            If Not File.Exists(strFilepathUnzipped) Then
                Throw New ArgumentException(String.Format("Could not find {0} after unzip...", strFilepathUnzipped))
            End If
            efiReturnValue = New ExpayFileInfo(strFilepathUnzipped)
        Catch ex As Exception
            ex.Data.Add("pv_FilepathToUnzip", pv_FilepathToUnzip)
            ex.Data.Add("pv_DestFolderpath", pv_DestFolderpath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return efiReturnValue
    End Function

    Public Shared Function CopyUnzipLastExpayTransFile(pv_ClientId As String, pv_ExpaySaveOrigFolderpath As String, pv_WorkFolderpath As String, ByRef pvo_Zipfilepath As String) As ExpayFileInfo
        Dim efiReturnValue As ExpayFileInfo = Nothing
        Try
            ' Cleared first, so a caller that sees an exception before the copy finds "".
            ' pvo_Zipfilepath is ByRef, so once it is set below the caller keeps the copied path
            ' even if the unzip then throws, and can use it to clean up.
            pvo_Zipfilepath = ""
            Dim efiLastExpayZip As ExpayFileInfo = Solneria.AppLib.ServerOptions.GetExpayLastTransmissionExpayFileInfo(pv_ExpaySaveOrigFolderpath, pv_ClientId)
            If efiLastExpayZip Is Nothing Then
                Throw New Exception(String.Format("Could not locate Expressopay transmission file in: {0}.", pv_ExpaySaveOrigFolderpath))
            End If
            If Not Directory.Exists(pv_WorkFolderpath) Then
                Directory.CreateDirectory(pv_WorkFolderpath)
            End If
            Dim strZipfilepath As String = Path.Combine(pv_WorkFolderpath, efiLastExpayZip.Filename)
            ' Overwrites a copy left in the work folder by an earlier run.
            File.Copy(efiLastExpayZip.Filepath, strZipfilepath, True)
            pvo_Zipfilepath = strZipfilepath
            efiReturnValue = Solneria.AppLib.ServerOptions.UnzipExpayFile(strZipfilepath, pv_WorkFolderpath)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return efiReturnValue
    End Function

    ''' <summary>
    ''' Reads the client's notification e-mail through the linked server on the SOLNERIA_Prod
    ''' connection. Single quotes in the client id are doubled, and a null id becomes an empty
    ''' string. RTRIM on CLNT4Z lets a space-padded stored id match a trimmed id.
    ''' </summary>
    Public Shared Function GetExpayNotificationEmailFromIbm(pv_ClientId As String) As String
        Dim strReturnValue As String = ""
        Try
            Dim strSql As String
            ' Runs against SOLNERIA_Prod, and the four-part name reaches the IBM table through the
            ' linked server.
            Dim strConnString As String = GetSqlServerConnString(SqlServerDbSolneriaProd, True)
            Dim strTableName As String = GetSqlIbmLinkedTableName(IbmConnLibProd, IbmEmailTable)
            strSql = String.Format("SELECT RTRIM(LTRIM(MAIL4Z)) FROM {0} WHERE RTRIM(CLNT4Z) = '{1}'", strTableName, If(pv_ClientId, "").Replace("'", "''"))
            Using objConn As New MyConnection(MyProviderModes.Sql, MyProviderDbTypes.SqlServer, strConnString, "", False)
                strReturnValue = objConn.ExecuteScalar(strSql)
            End Using
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Returns every row of the email table, with client id, email and the cloud column left
    ''' untrimmed, unlike the single-client lookups.
    ''' </summary>
    Public Shared Function GetExpayNotificationEmails() As DataTable
        Dim dtReturnValue As DataTable = Nothing
        Try
            Dim strSql As String
            Dim strConnString As String = GetSqlServerConnString(SqlServerDbSolneriaProd, True)
            Dim strTableName As String = GetSqlIbmLinkedTableName(IbmConnLibProd, IbmEmailTable)
            strSql = String.Format("SELECT CLNT4Z, MAIL4Z, CLOU4Z FROM {0}", strTableName)
            Using objConn As New MyConnection(MyProviderModes.Sql, MyProviderDbTypes.SqlServer, strConnString, "", False)
                dtReturnValue = objConn.GetTable("", strSql, True, Nothing)
            End Using
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return dtReturnValue
    End Function

    ''' <summary>
    ''' Reads the CLOU4Z column for one client and returns it trimmed and upper-cased; a blank or
    ''' whitespace value becomes "N".
    ''' </summary>
    Public Shared Function GetExpayTransmitMethodFromIbm(pv_ClientId As String) As String
        Dim strReturnValue As String = ""
        Try
            Dim strSql As String
            Dim strConnString As String = GetSqlServerConnString(SqlServerDbSolneriaProd, True)
            Dim strTableName As String = GetSqlIbmLinkedTableName(IbmConnLibProd, IbmEmailTable)
            strSql = String.Format("SELECT RTRIM(LTRIM(CLOU4Z)) FROM {0} WHERE RTRIM(CLNT4Z) = '{1}'", strTableName, If(pv_ClientId, "").Replace("'", "''"))
            Using objConn As New MyConnection(MyProviderModes.Sql, MyProviderDbTypes.SqlServer, strConnString, "", False)
                strReturnValue = objConn.ExecuteScalar(strSql)
                strReturnValue = strReturnValue.ToUpper.Trim
            End Using
            If String.IsNullOrWhiteSpace(strReturnValue) Then
                strReturnValue = "N"
            End If
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    Public Shared Function GetExpayTransmitMethodFromSqlServer(pv_SqlServerDbName As String, pv_ClientId As String) As String
        Dim strReturnValue As String = ""
        Try
            Dim strSql As String
            ' The connection opens on PCInput, but the query uses a three-part name, so it reads
            ' tblClientControl in whichever database pv_SqlServerDbName names on the same server.
            Dim strConnString As String = GetSqlServerConnString(SqlServerDbPCInput, True)
            ' ISNULL turns a stored NULL into 'N' on the server, and the code below also
            ' upper-cases the value, so " y " comes back as "Y".
            strSql = "SELECT RTRIM(LTRIM(ISNULL(CCTL_AttributeValue,'N'))) AS UseCloud"
            strSql += String.Format(" FROM {0}.DBO.tblClientControl", pv_SqlServerDbName)
            strSql += " WHERE CCTL_AttributeGroup = 'ExpaySettings' AND CCTL_AttributeName = 'UseCloud'"
            strSql += String.Format(" AND LTRIM(RTRIM(ClientId)) = '{0}'", If(pv_ClientId, "").Replace("'", "''"))
            Using objConn As New MyConnection(MyProviderModes.Sql, MyProviderDbTypes.SqlServer, strConnString, "", False)
                strReturnValue = objConn.ExecuteScalar(strSql)
                strReturnValue = strReturnValue.ToUpper.Trim
            End Using
            If String.IsNullOrWhiteSpace(strReturnValue) Then
                strReturnValue = "N"
            End If
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    Public Shared Function GetExpayProcessStatusFromSqlServer(pv_ClientId As String, pv_ArchiveMode As Boolean) As String
        Dim strReturnValue As String = ""
        Try
            Dim strSql, strConnString As String
            ' Archive mode sends both the connection and the table name to PCArchive; otherwise
            ' both go to PCInput.
            Dim strDbName As String = If(pv_ArchiveMode, SqlServerDbPCArchive, SqlServerDbPCInput)
            strConnString = GetSqlServerConnString(strDbName, True)
            ' A NULL status comes back as an empty string. The value is neither trimmed nor
            ' upper-cased, unlike the transmit-method lookups.
            strSql = String.Format("SELECT ISNULL(ProcessStatus,'') AS ProcStatus FROM {0}.DBO.tblClients WHERE LTRIM(RTRIM(ClientId)) = '{1}'", strDbName, If(pv_ClientId, "").Replace("'", "''"))
            Using objConn As New MyConnection(MyProviderModes.Sql, MyProviderDbTypes.SqlServer, strConnString, "", False)
                strReturnValue = objConn.ExecuteScalar(strSql)
            End Using
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    Public Shared Function GetRemoteFilesWorkerParmsFtp() As RemoteFilesWorkerParmsFtp
        Dim objParms As RemoteFilesWorkerParmsFtp = Nothing
        Try
            ' Built from the same decrypted host, user and password as GetExpayFtpClient.
            objParms = New RemoteFilesWorkerParmsFtp(GetExpayFtpHostConnString(), GetExpayFtpUser(), GetExpayFtpPwd())
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objParms
    End Function

    Public Shared Function GetRemoteFilesWorkerParmsAzCloud() As RemoteFilesWorkerParmsAzCloud
        Dim objParms As RemoteFilesWorkerParmsAzCloud = Nothing
        Try
            ' Always points at the expay-db container; the folder inside it comes from
            ' GetRemoteFolderpath.
            objParms = New RemoteFilesWorkerParmsAzCloud(GetAzCloudConnStringSolneria(), AzCloudContainerExpayDb)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objParms
    End Function

    ''' <summary>
    ''' Returns a new worker on every call. Any location other than Ftp or AzCloud throws, with the
    ''' location added to the exception's Data.
    ''' </summary>
    Public Shared Function GetRemoteFilesWorker(pv_RemoteLocation As RemoteLocations) As IRemoteFilesWorker
        Dim objWorker As IRemoteFilesWorker = Nothing
        Try
            Select Case pv_RemoteLocation
                Case RemoteLocations.Ftp
                    Dim objParmsFtp As RemoteFilesWorkerParmsFtp = GetRemoteFilesWorkerParmsFtp()
                    objWorker = New RemoteFilesWorkerFtp(objParmsFtp)
                Case RemoteLocations.AzCloud
                    Dim objParmsAzCloud As RemoteFilesWorkerParmsAzCloud = GetRemoteFilesWorkerParmsAzCloud()
                    objWorker = New RemoteFilesWorkerAzCloud(objParmsAzCloud)
                Case Else
                    Throw New Exception("Cannot get worker for the remote location given.")
            End Select
        Catch ex As Exception
            ex.Data.Add("pv_RemoteLocation", pv_RemoteLocation)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objWorker
    End Function

    ''' <summary>
    ''' FTP returns "/" whatever the operation or category. For the cloud, Download gives "download"
    ''' for Expay files and "RptVwr" for report-viewer files, while Upload gives "upload" for any
    ''' category. Any other combination throws.
    ''' </summary>
    Public Shared Function GetRemoteFolderpath(pv_RemoteLocation As RemoteLocations, pv_RemoteOperation As RemoteOperations, pv_SolneriaFileCategory As SolneriaFileCategories) As String
        Dim strReturnValue As String = ""
        Try
            Select Case pv_RemoteLocation
                Case RemoteLocations.Ftp
                    strReturnValue = FtpHomeFolder
                Case RemoteLocations.AzCloud
                    Select Case pv_RemoteOperation
                        Case RemoteOperations.Download
                            Select Case pv_SolneriaFileCategory
                                Case SolneriaFileCategories.Expay
                                    strReturnValue = AzCloudFolder_Download_Expay
                                Case SolneriaFileCategories.RptVwr
                                    strReturnValue = AzCloudFolder_Download_RptVwr
                                Case Else
                                    Throw New Exception("pv_SolneriaFileCategory is invalid.")
                            End Select
                        Case RemoteOperations.Upload
                            strReturnValue = AzCloudFolder_Upload_Expay
                        Case Else
                            Throw New Exception("pv_RemoteOperation is invalid.")
                    End Select
                Case Else
                    Throw New Exception("Cannot determine remote folderpath for remote location given.")
            End Select
        Catch ex As Exception
            ex.Data.Add("pv_RemoteLocation", pv_RemoteLocation)
            ex.Data.Add("pv_RemoteOperation", pv_RemoteOperation)
            ex.Data.Add("pv_SolneriaFileCategory", pv_SolneriaFileCategory)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

    Public Shared Sub SendRemoteFileToClientToDownload(pv_RemoteLocation As RemoteLocations, pv_SolneriaFileCategory As SolneriaFileCategories, pv_FilepathToSend As String, pv_LeaveAsTmpOnRemote As Boolean, SendMessage As PubLib.Messenger)
        Try
            ' SendMessage is invoked before anything else, so the delegate must not be Nothing.
            SendMessage(String.Format("Initializing remote files worker for {0}...", pv_RemoteLocation))
            Dim efi As ExpayFileInfo
            Dim strFilenameTmp, strFilenameZip, strRemoteFilepathTmp, strRemoteFilepathZip, strRemoteFolderpath As String
            Dim objWorker As IRemoteFilesWorker = GetRemoteFilesWorker(pv_RemoteLocation)
            strRemoteFolderpath = GetRemoteFolderpath(pv_RemoteLocation, RemoteOperations.Download, pv_SolneriaFileCategory)
            efi = New ExpayFileInfo(pv_FilepathToSend)
            ' Both remote names come from FilenameBase, so the local file's own extension never
            ' appears on the remote side.
            strFilenameTmp = efi.FilenameBase & ".tmp"
            strFilenameZip = efi.FilenameBase & ".zip"
            ' Path.Combine adds no separator after "/", so FTP paths look like "/x.tmp", while a
            ' cloud folder gives "download\x.tmp", using the Windows separator.
            strRemoteFilepathTmp = Path.Combine(strRemoteFolderpath, strFilenameTmp)
            strRemoteFilepathZip = Path.Combine(strRemoteFolderpath, strFilenameZip)
            ' Both names are cleared first, so neither an old .tmp nor an old .zip can block the
            ' upload or the rename, or be mistaken for the new file.
            If objWorker.FileExists(strRemoteFilepathTmp) Then
                SendMessage(String.Format("Remote file {0} exists, deleting...", strRemoteFilepathTmp))
                objWorker.Delete(strRemoteFilepathTmp)
            End If
            If objWorker.FileExists(strRemoteFilepathZip) Then
                SendMessage(String.Format("Remote file {0} exists, deleting...", strRemoteFilepathZip))
                objWorker.Delete(strRemoteFilepathZip)
            End If
            SendMessage(String.Format("Uploading {0} to {1}...", pv_FilepathToSend, strRemoteFilepathTmp))
            ' The file is uploaded under the .tmp name, so a client watching for the .zip name
            ' cannot pick it up before the upload is complete.
            objWorker.Upload(pv_FilepathToSend, strRemoteFilepathTmp)
            ' The existence checks after the upload and after the rename turn a silent remote
            ' failure into an exception.
            If Not objWorker.FileExists(strRemoteFilepathTmp) Then
                Throw New Exception("Could not find remote uploaded file.")
            End If
            ' When pv_LeaveAsTmpOnRemote is True, the file stays as .tmp and is never offered
            ' under its .zip name.
            If Not pv_LeaveAsTmpOnRemote Then
                SendMessage(String.Format("Renaming remote file {0} to {1}...", strRemoteFilepathTmp, strRemoteFilepathZip))
                objWorker.Rename(strRemoteFilepathTmp, strRemoteFilepathZip)
                If Not objWorker.FileExists(strRemoteFilepathZip) Then
                    Throw New Exception("Could not find remote renamed file.")
                End If
            End If
            SendMessage("Upload succeeded.")
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Applies every active schema change, in ESC_SchemaChangeId order, to one database file and
    ''' writes one log row for each change it attempts. A change that fails is logged first and then
    ''' stops the run, so later changes are not applied; a failed log insert also stops the run.
    ''' </summary>
    Public Shared Sub ProcessExpaySchemaChanges(pv_MyConnSqlSvr As MyConnection, pv_MyConnExpayDb As MyConnection, pv_ClientId As String, pv_ExpayDbFilepath As String, pv_AppLog As CAppLog)
        Dim cmd As New SqlCommand
        Dim rdr As SqlDataReader
        Dim rgxWhitespace As New Regex("\s")
        Dim blnSchemaChangeSucceeded, blnSkipSchemaChange As Boolean
        Dim dtSchemaInfo As DataTable
        Dim strSchemaChangeColumn, strSchemaChangeDesc, strSchemaChangeError, strSchemaChangeId, strSqlLog, strSchemaChangeSkipIfExists, strSchemaChangeSql, strSchemaChangeTable, strSql As String
        Dim dr As DataRow
        Try
            pv_AppLog.SendMessage("Reading active schema changes on server...")
            strSql = String.Format("SELECT * FROM {0} WHERE ESC_IsActive = 'Y' ORDER BY ESC_SchemaChangeId", ExpaySchemaChangeTable)
            ' The cast needs pv_MyConnSqlSvr to wrap a SqlConnection, and ExecuteReader needs that
            ' connection to be open already.
            cmd.Connection = CType(pv_MyConnSqlSvr.IDbConnection(), SqlConnection)
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = SqlTimeoutInSeconds
            cmd.CommandText = strSql
            rdr = cmd.ExecuteReader()
            If Not rdr.HasRows Then
                pv_AppLog.SendMessage("No active Expay schema changes were found, exiting...")
                ' Exit Sub still runs the Finally block, so the reader is closed on this path too.
                Exit Sub
            End If
            pv_AppLog.SendMessage("Looping through ExpaySchemaChanges...")
            strSchemaChangeId = ""
            strSchemaChangeDesc = ""
            strSchemaChangeSql = ""
            strSchemaChangeSkipIfExists = ""
            strSchemaChangeTable = ""
            strSchemaChangeColumn = ""
            blnSchemaChangeSucceeded = False
            strSchemaChangeError = ""
            strSqlLog = ""
            dtSchemaInfo = Nothing
            blnSkipSchemaChange = False
            While rdr.Read()
                ' Every field is reset for each row, so a value from the previous change cannot
                ' carry over.
                strSchemaChangeId = ""
                strSchemaChangeDesc = ""
                strSchemaChangeSql = ""
                strSchemaChangeSkipIfExists = ""
                strSchemaChangeTable = ""
                strSchemaChangeColumn = ""
                blnSchemaChangeSucceeded = False
                strSchemaChangeError = ""
                dtSchemaInfo = Nothing
                blnSkipSchemaChange = False
                pv_AppLog.SendMessage("...")
                pv_AppLog.SendMessage("Fetching schema change info...")
                strSchemaChangeId = rdr("ESC_SchemaChangeId").ToString()
                strSchemaChangeDesc = rdr("ESC_SchemaChangeDesc").ToString()
                strSchemaChangeSql = rdr("ESC_SchemaChangeSQL").ToString()
                strSchemaChangeSkipIfExists = rdr("ESC_SchemaChangeSkipIfExists").ToString()
                strSchemaChangeTable = rdr("ESC_SchemaChangeTable").ToString()
                strSchemaChangeColumn = rdr("ESC_SchemaChangeColumn").ToString()
                pv_AppLog.SendMessage("Schema Change Id: {0}", strSchemaChangeId)
                pv_AppLog.SendMessage("Schema Change Desc: {0}", strSchemaChangeDesc)
                ' Removes all whitespace and keeps 25 characters. Example: "ALTER TABLE X ADD Y
                ' INT" logs as "ALTERTABLEXADDYINT...", which is 18 characters and so not cut.
                pv_AppLog.SendMessage("Schema Change SQL: {0}", Left(rgxWhitespace.Replace(strSchemaChangeSql, String.Empty), 25) & "...")
                pv_AppLog.SendMessage("Schema Change SkipIfExists: {0}", strSchemaChangeSkipIfExists)
                pv_AppLog.SendMessage("Schema Change Table: {0}", strSchemaChangeTable)
                pv_AppLog.SendMessage("Schema Change Column: {0}", strSchemaChangeColumn)
                ' The skip check runs only for the exact value "Y"; any other value, blank
                ' included, always runs the change.
                If strSchemaChangeSkipIfExists = "Y" Then
                    pv_AppLog.SendMessage("Checking to see if schema object exists...")
                    ' With neither table nor column named, nothing can be checked, so the change
                    ' runs.
                    If strSchemaChangeTable = "" And strSchemaChangeColumn = "" Then
                        pv_AppLog.SendMessage("SchemaChangeTable and SchemaChangeColumn are both empty, skipping check...")
                    ElseIf strSchemaChangeColumn = "" Then
                        pv_AppLog.SendMessage("SchemaChangeColumn is empty, just checking to see if table {0} exists...", strSchemaChangeTable)
                        dtSchemaInfo = pv_MyConnExpayDb.GetOledbTableSchemaInfo(strSchemaChangeTable)
                        If dtSchemaInfo.Rows.Count > 0 Then
                            pv_AppLog.SendMessage("Table exists, skipping schema change...")
                            blnSkipSchemaChange = True
                        End If
                    Else
                        pv_AppLog.SendMessage("Checking to see if column {0} exists in table {1}...", strSchemaChangeColumn, strSchemaChangeTable)
                        dtSchemaInfo = pv_MyConnExpayDb.GetOledbTableColumnsSchemaInfo(strSchemaChangeTable)
                        ' The loop does not stop at the first match; it only sets the flag, so a
                        ' second match just logs the message again.
                        For Each dr In dtSchemaInfo.Rows
                            If dr("COLUMN_NAME").ToString() = strSchemaChangeColumn Then
                                pv_AppLog.SendMessage("Column exists, skipping schema change...")
                                blnSkipSchemaChange = True
                            End If
                        Next
                    End If
                End If
                If Not blnSkipSchemaChange Then
                    ' An error from the change itself is held back so the log row can record it
                    ' before the run aborts.
                    Try
                        pv_AppLog.SendMessage("Executing schema change sql...")
                        pv_MyConnExpayDb.ExecuteNonQuery2(strSchemaChangeSql)
                        blnSchemaChangeSucceeded = True
                    Catch exSchema As Exception
                        blnSchemaChangeSucceeded = False
                        strSchemaChangeError = xGetExceptionInfo(exSchema, "")
                    End Try
                    strSqlLog = String.Format("INSERT INTO {0}", ExpaySchemaChangeLogTable)
                    strSqlLog += " (ESCL_SchemaChangeId, ESCL_SchemaChangeClientId, ESCL_SchemaChangeExpayDbFilepath, ESCL_SchemaChangeResult, ESCL_SchemaChangeError, ESCL_SysAddedByDate, ESCL_SysAddedByUser, ESCL_SysAddedByProg)"
                    ' The id goes in unquoted as a number and the result as "True" or "False". The
                    ' date is the app log's start time, so every row from one run carries the same
                    ' timestamp.
                    strSqlLog += String.Format(" VALUES ({0},'{1}','{2}','{3}','{4}','{5}','{6}','{7}')", strSchemaChangeId, If(pv_ClientId, "").Replace("'", "''"), If(pv_ExpayDbFilepath, "").Replace("'", "''"), blnSchemaChangeSucceeded.ToString, strSchemaChangeError.ToString.Replace("'", "''"), String.Format("{0:MM/dd/yyyy HH:mm:ss}", pv_AppLog.Stats.StartTime), Environment.UserName.ToString.Replace("'", "''"), pv_AppLog.AppInfo.AppNameCleaned)
                    Try
                        pv_MyConnSqlSvr.ExecuteNonQuery2(strSqlLog)
                    Catch exLog As Exception
                        exLog.Data.Add("Info", "Logging to SchemaChangeLog failed.")
                        Throw exLog
                    End Try
                    ' Thrown only after the log row is written, which means the failure is always
                    ' recorded before the remaining changes are abandoned.
                    If Not blnSchemaChangeSucceeded Then
                        Throw New Exception("Schema change failed. Please see app log or schema change log for details.")
                    End If
                End If
            End While
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        Finally
            ' The check handles an exception thrown before ExecuteReader assigned rdr.
            If rdr IsNot Nothing Then rdr.Close()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chosen file only if it parses as an ExpayDb type, and returns Nothing on cancel
    ''' or on any other file. pvo_OutputMessage says which case happened.
    ''' </summary>
    Public Shared Function PromptForFilepathExpayMdb(pv_ExpayDbPathCurrent As String, pv_ExpayDbFilePath As String, ByRef pvo_OutputMessage As String, Optional pv_ParentWinForm As System.Windows.Forms.Form = Nothing) As ExpayFileInfo
        Dim efiReturnValue As ExpayFileInfo = Nothing
        Dim efi As ExpayFileInfo
        Dim strFileDesc, strInitialFilepath, strFilter, strInitialFolder, strPrompt, strFilepathChosen As String
        Try
            pvo_OutputMessage = ""
            strFileDesc = ""
            strPrompt = ""
            strInitialFolder = ""
            strInitialFilepath = ""
            strFilter = ""
            strFilepathChosen = ""
            strFileDesc = "Expressopay database"
            strPrompt = "Please choose an " & strFileDesc & "..."
            strInitialFolder = pv_ExpayDbPathCurrent
            strInitialFilepath = pv_ExpayDbFilePath
            ' The picker shows only files ending in Expay.mdb or Expay.solneria.
            strFilter = strFileDesc & "|*Expay.mdb;*Expay.solneria"
            strFilepathChosen = PubLib.PromptUserWithFilePicker(strInitialFolder, strInitialFilepath, strPrompt, strFilter, pv_ParentWinForm)
            ' An empty path is treated as cancel. Exit Try jumps past End Try, so Nothing is
            ' returned with the cancel message.
            If strFilepathChosen = "" Then
                pvo_OutputMessage = "User pressed cancel."
                Exit Try
            End If
            efi = New ExpayFileInfo(strFilepathChosen)
            ' A file that got through the picker's filter is still rejected unless ExpayFileInfo
            ' classifies it as ExpayDb.
            Select Case efi.ExpayFileType
                Case ExpayFileTypes.ExpayDb
                    efiReturnValue = efi
                    pvo_OutputMessage = String.Format("ClientId: {0}, Filepath chosen: {1}", efi.ClientId, efi.Filepath)
                Case Else
                    pvo_OutputMessage = String.Format("The file chosen is not a valid {0} file.", strFileDesc)
            End Select
        Catch ex As Exception
            ex.Data.Add("pv_ExpayDbPathCurrent", pv_ExpayDbPathCurrent)
            ex.Data.Add("pv_ExpayDbFilePath", pv_ExpayDbFilePath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return efiReturnValue
    End Function

#End Region

#Region "Rpt Viewer Options"

    ''' <summary>
    ''' GetRptVwrCCryptKey passes this same suffix with every client id.
    ''' </summary>
    Public Const RptVwrClientKeySuffix As String = "<RPTVWR_CLIENT_KEY_SUFFIX>"
    Public Const RptVwrFilesServerFolderpath As String = "\\" & SqlServerConnServer & "\DataIn\Working\CreateRptVwrFilesFromAS400"
    ''' <summary>
    ''' Written out in full rather than built from SqlServerConnServer, so it does not follow
    ''' changes to that constant.
    ''' </summary>
    Public Const RptVwrFilesServerFolderpathTest As String = "\\appserver01.example\d$\ENV_TEST\Working\CreateRptVwrFilesFromAS400"

    ''' <summary>
    ''' Takes Object so that a data-row value can be passed in. CStr turns Nothing into an empty
    ''' string but throws on DBNull.
    ''' </summary>
    Public Shared Function GetRptVwrCCryptKey(pv_ClientId As Object) As CCryptKey
        Return CCryptKey.GetNewCCryptKeyClient(CStr(pv_ClientId), RptVwrClientKeySuffix)
    End Function

#End Region

#Region "Email Folder Options"

    ''' <summary>
    ''' "MAPI" is the only namespace name Outlook's GetNamespace accepts.
    ''' </summary>
    Public Const ProcessEmailOutlookNamespace As String = "MAPI"
    Public Const ProcessEmailOutlookFolder As String = "ExPay_DataIn"
    Public Const ProcessEmailOutlookDefaultUser As String = "Alex"
    Public Const ProcessEmailOutlookAddressBook As String = "Global Address List"
    ''' <summary>
    ''' The spaces on both sides are part of the marker text.
    ''' </summary>
    Public Const ProcessEmailOutlookProcessedFlag As String = " ** Processed ** "

    ''' <summary>
    ''' Sends through the caller's Outlook instance as the signed-in profile, with pv_From applied
    ''' as the on-behalf-of name. pv_To is split on semicolons and every recipient must resolve, or
    ''' nothing is sent.
    ''' </summary>
    Public Shared Sub SendOutlookEmail(pv_OutlookApp As Outlook.Application, pv_Subject As String, pv_Body As String, pv_From As String, pv_To As String, Optional pv_AttachmentFilepath As String = "", Optional pv_BodyIsHtml As Boolean = True)
        Dim objMailItem As Outlook.MailItem
        Dim strRecipients() As String
        Dim strRecipient As String
        Try
            objMailItem = CType(pv_OutlookApp.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
            With objMailItem
                ' Saving first stores the item as a draft before its fields are filled in.
                .Save()
                .Subject = pv_Subject
                .SentOnBehalfOfName = pv_From
                If pv_BodyIsHtml Then .HTMLBody = pv_Body Else .Body = pv_Body
                strRecipients = pv_To.Split(";"c)
                For Each strRecipient In strRecipients
                    .Recipients.Add(strRecipient)
                Next
                ' ResolveAll returns False if any one name fails to resolve, and the method then
                ' throws before any attachment is added or the message is sent.
                If Not .Recipients.ResolveAll() Then
                    Throw New Exception("Error resolving recipients.")
                End If
                If pv_BodyIsHtml Then
                    .BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                Else
                    .BodyFormat = Outlook.OlBodyFormat.olFormatPlain
                End If
            End With
            ' An empty or Nothing path means no attachment. A path that is given but missing
            ' throws, and the message is not sent.
            If Not String.IsNullOrEmpty(pv_AttachmentFilepath) Then
                If Not File.Exists(pv_AttachmentFilepath) Then
                    Throw New Exception("Attachment does not exist.")
                End If
                objMailItem.Attachments.Add(pv_AttachmentFilepath)
                objMailItem.Save()
            End If
            objMailItem.Send()
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

#End Region

#Region "Access Db Version Control Options"

    Public Const AccessDbVersionControlFilePath As String = "\\" & SqlServerConnServer & "\d$\ENV_PROD\ExpayUpload\ExpressOPay_Control.mdb"

#End Region

#Region "PDF Security Options"

    Public Const PdfViewerAdmins As String = "JDOE,ASMITH,SVCACCT,MJONES" 'For access to secured folderpaths, computer login only.
    ''' <summary>
    ''' Comma-separated UNC roots; no method in this class splits or reads them.
    ''' </summary>
    Public Const PdfViewerProtectedFolderPaths As String = "\\fileserver01.example\PDFArchive\PDFWEB,\\fileserver01.example\RLData-PGM\PDFArchive-PreviousTaxYears,\\fileserver01.example\PDFArchive\PDFArchive"

    Public Const PdfFilenameCheckoutCoverpage As String = "COVER PAGE_SPP111.PDF"
    ''' <summary>
    ''' The run of spaces is part of the actual file name, so the name must match character for
    ''' character.
    ''' </summary>
    Public Const PdfFilenameCheckoutCoverpageEoj As String = "COVER PAGE                           EOJ_SPP111.PDF"
    Public Const PdfFolderpathCurrTaxYears As String = "\\fileserver01.example\PDFArchive\PDFWEB"
    Public Const PdfFolderpathPrevTaxYears As String = "\\fileserver01.example\RLData-PGM\PDFArchive-PreviousTaxYears"
    Public Const PdfFolderpathTaxService As String = "\\fileserver01.example\PDFArchive\PDFArchive-TaxService"
    Public Const PdfFolderpathTaxServiceNew As String = "\\fileserver01.example\PDFArchive\PDFArchive-TaxService-New"
    Public Const PdfFolderpathFgxError As String = "\\appserver01.example\Shugo\Fgx\MPZip\FgxError"
    Public Const PdfFolderpathFgxErrorResend As String = "\\appserver01.example\Shugo\Fgx\MPZip"
    Public Const PdfFolderpathFgxErrorPdfViewer As String = "\\fileserver01.example\PDFArchive\PDFArchive-FgxError\SOLNERIA\2014\FgxErrors_Misc_20140101"
    Public Const PdfFolderpathCdBurning As String = "C:\RLDATA\CdBurning"

    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object. Both sides are upper-cased, so
    ''' the match ignores case, but only a whole name in the list counts: "svcacct" matches, "svc"
    ''' does not. A Nothing username throws from ToUpper.
    ''' </summary>
    Public Shared ReadOnly Property PdfViewerUserIsAdmin(pv_Username As String)
        Get
            Return Array.IndexOf(PdfViewerAdmins.ToUpper.Split(","c), pv_Username.ToUpper) >= 0
        End Get
    End Property

#End Region

#Region "PDF Zip Options"

    Public Const PdfZipShugoWorkFolderpathProd As String = "\\" & SqlServerConnServer & "\Shugo\Fgx\Work"
    Public Const PdfZipShugoWorkFolderpathTest As String = "\\" & SqlServerConnServer & "\Shugo\Fgx_Test\Work"
    Public Const PdfZipShugoMPZipFolderpathProd As String = "\\" & SqlServerConnServer & "\Shugo\Fgx\MPZip"
    Public Const PdfZipShugoMPZipFolderpathTest As String = "\\" & SqlServerConnServer & "\Shugo\Fgx_Test\MPZip"
    Public Const PdfZipArchiveFolderpathTest As String = "\\" & SqlServerConnServer & "\Shugo\Fgx_Test\PdfWebTest"
    ''' <summary>
    ''' Lists the first two roots of PdfViewerProtectedFolderPaths, in the same comma-separated
    ''' form.
    ''' </summary>
    Public Const PdfZipProtectedFolderpaths As String = "\\fileserver01.example\PDFArchive\PDFWEB,\\fileserver01.example\RLData-PGM\PDFArchive-PreviousTaxYears"
    ''' <summary>
    ''' Stored without a leading dot.
    ''' </summary>
    Public Const PdfZipShugoFileExt As String = "mpzip"
    Public Const PdfZipCopyFilesToShugoZipFolder As Boolean = True
    Public Const PdfZipDeleteShugoWorkFolderOnExit As Boolean = True
    Public Const PdfZipUseProgramIds As Boolean = True
    Public Const PdfZipLimitToClients As String = ""
    Public Const PdfZipCheckDistClients As String = "*"

#End Region

End Class
