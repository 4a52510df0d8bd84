Imports solneria.AppLib
Imports solneria.AzCloudLib
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms
Imports System.Data
Imports System.Text
Imports System.Net
Imports System.Net.Sockets

Partial Public Module RLCloudAPILib
    ''' <summary>
    ''' Builds pipe-delimited log lines that carry user, machine and app details and appends them to
    ''' a cloud append blob through RLCloudAPILib_AppendBlob. The two LogSchema properties describe
    ''' the field order of the generic and transmit line formats.
    ''' </summary>
    Public Class clsLogFormat
        '-----------------------------------------------------------------------------------------------------
        'Variables
        Private myRLCloudLibAPI As New RLCloudAPILib.RLCloudAPILib_AppendBlob
        ''' <summary>
        ''' Used only to read the stored ClientId from the registry when the caller passes a blank
        ''' client id.
        ''' </summary>
        Private myRLCloudLibAPIUtilities As New RLCloudAPILib.clsUtilities
        ''' <summary>
        ''' Captured once in the constructor, so every line written by an instance repeats the same
        ''' domain, user, machine and address.
        ''' </summary>
        Private m_UserDomainName As String
        Private m_UserName As String
        Private m_MachineName As String
        ''' <summary>
        ''' IPv4 addresses only; if the lookup fails the list is empty and the IP field is written
        ''' blank.
        ''' </summary>
        Private m_lstOfIPAddresses As New List(Of String)
        '-----------------------------------------------------------------------------------------------------
        'Subs
        'InitClass

        Public Sub New()
            m_UserDomainName = Environment.UserDomainName
            m_UserName = Environment.UserName
            m_MachineName = Environment.MachineName

            m_lstOfIPAddresses = GetIPAddress()
        End Sub
        '-----------------------------------------------------------------------------------------------------
        'Functions
        '-----------------------------------------------------------------------------------------------
        ' 20200825-Added beta expay by adding second log schema
        '-----------------------------------------------------------------------------------------------

        Public Function FormatLog_v20200825(pv_strAppendBlob As String _
                                           , pv_AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo _
                                           , pv_ClientId As String _
                                           , pv_EmpId As String _
                                           , pv_lstOfString As List(Of List(Of String)) _
                                           ) As String

            ' An empty list writes nothing and returns "", so no cloud call is made.
            Dim strRetMsg As String = ""

            If pv_lstOfString.Count > 0 Then
                strRetMsg = WriteLog_v20200825(pv_strAppendBlob, pv_AppInfo, pv_ClientId, pv_EmpId, pv_lstOfString)
            End If

            Return strRetMsg
        End Function
        Private Function WriteLog_v20200825(pv_strAppendBlob As String _
                                   , pv_Appinfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo _
                                   , pv_ClientId As String _
                                   , pv_EmpId As String _
                                   , pv_lstOfString As List(Of List(Of String)) _
                                   ) As String
            'Passed a list of strings that contains the msg to log.  Multiple RichTextBoxes can be passed
            'and each one has a list of text lines
            Dim strSysDate As String
            Dim strSysTime As String
            Dim myDelimiter As String
            Dim strRetMsg As String = ""
            '--------------------------------------------------

            strSysDate = Now.ToShortDateString
            ' Date and time are read once, so every line from one call carries the same stamp, in
            ' the current culture's short formats.
            strSysTime = Now.ToShortTimeString
            myDelimiter = "|"

            Try
                ' A blank client id first tries the registry ClientId value, then "NoClientId"; a
                ' missing registry value comes back as DBNull, whose ToString is "", so the
                ' placeholder applies.
                If Trim(pv_ClientId) = "" Then pv_ClientId = myRLCloudLibAPIUtilities.Db_ExpayRegistry("GetSetting", "ClientId", "").ToString()
                If Trim(pv_ClientId) = "" Then pv_ClientId = "NoClientId"
                If Trim(pv_EmpId) = "" Then pv_EmpId = "NoEmpId"
                ' Each inner list needs at least two entries, the message at 0 and the category at
                ' 1, as HandleAppendCloudLog_FormatMsg builds them.
                Dim lstFinalLogMsg As New List(Of String)
                Dim myStringBuilder As New StringBuilder

                For Each LineItem In pv_lstOfString
                    ' The field order matches LogSchema_Generic. Every field, including the last,
                    ' is followed by "|", and the line ends with CRLF. For example:
                    ' "name|date|time|C100|NoEmpId|domain|user|machine|ip|version|path|Saved|Info|"
                    ' plus CRLF.
                    myStringBuilder.Append(pv_strAppendBlob)
                    'sysDate  sysTime Client Id Emp Id  Net Doman, UserName, Machine Name, IPAddres , AppVersion, App Path and Log Message
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(strSysDate)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(strSysTime)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_ClientId)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_EmpId)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_UserDomainName)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_UserName)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_MachineName)
                    myStringBuilder.Append(myDelimiter)
                    ' FirstOrDefault gives Nothing for an empty list, and appending Nothing adds
                    ' no text, leaving the IP field empty.
                    myStringBuilder.Append(m_lstOfIPAddresses.FirstOrDefault())
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_Appinfo.Version.ToString)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_Appinfo.DirectoryPath.ToString)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(LineItem(0))
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(LineItem(1))
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(vbCrLf)
                    lstFinalLogMsg.Add(myStringBuilder.ToString)

                    ' Cleared so the next line starts empty; all lines are collected and sent in a
                    ' single CloudAppend call.
                    myStringBuilder.Clear()
                Next
                Dim strMsg As String = ""

                ' A failed append returns the prefixed error text and success returns "".
                ' Exceptions, including those from building the lines, are rethrown with the
                ' method name in front.
                strMsg = myRLCloudLibAPI.CloudAppend(pv_strAppendBlob, lstFinalLogMsg)
                If strMsg.Contains("Error") Then
                    strRetMsg = "Error in myRLCloudLibAPI.CloudAppend- " & strMsg
                    Return strRetMsg
                End If
            Catch ex As Exception
                strRetMsg = "Error in RLCloudAPILib.clsLogFormat.WriteLog_v20200825- " & ex.Message
                Throw New Exception("Error in RLCloudAPILib.clsLogFormat.WriteLog_v20200825- " & ex.Message)
            End Try
            Return strRetMsg
        End Function
        ''' <summary>
        ''' Packs message and category into the two-entry list that the generic writer reads from
        ''' each item.
        ''' </summary>
        Public Function HandleAppendCloudLog_FormatMsg(pv_strMessage As String, pv_strCategory As String) As List(Of String)
            Dim LstCloudMessage As New List(Of String)

            LstCloudMessage.Add(pv_strMessage)
            LstCloudMessage.Add(pv_strCategory)
            '-----------------

            Return LstCloudMessage
        End Function
        ''' <summary>
        ''' Thirteen entries in the same order as the fields each generic line writes; each entry
        ''' gives field name, size and grid header label.
        ''' </summary>
        Public ReadOnly Property LogSchema_Generic() As List(Of List(Of String))
            'Reference this property for the design of the log table
            'Data fields are 0- Field Name, 1-Field Size and 2- Field Label used for DataGridView headers
            Get
                Dim lstRetVal As New List(Of List(Of String))
                Dim lstSingleDef As New List(Of String)
                lstSingleDef.Add("LOGN01")
                lstSingleDef.Add("128")
                lstSingleDef.Add("Log Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("SDAT01")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Sys Date")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("STIM01")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Sys Time")
                lstRetVal.Add(lstSingleDef)


                lstSingleDef = New List(Of String)
                lstSingleDef.Add("CLNT01")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Client Id")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("EMP01")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Emp Id")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("NDOM01")
                lstSingleDef.Add("64")
                lstSingleDef.Add("Net Domain")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("USER01")
                lstSingleDef.Add("64")
                lstSingleDef.Add("User Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("MACH01")
                lstSingleDef.Add("64")
                lstSingleDef.Add("Machine Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("IPAD01")
                lstSingleDef.Add("32")
                lstSingleDef.Add("IP Address")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("VERS01")
                lstSingleDef.Add("32")
                lstSingleDef.Add("App Version")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("PATH01")
                lstSingleDef.Add("64")
                lstSingleDef.Add("App Path")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("LMSG01")
                lstSingleDef.Add("256")
                lstSingleDef.Add("Message")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("LCAT01")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Category")
                lstRetVal.Add(lstSingleDef)


                Return lstRetVal
            End Get
        End Property
        '-----------------------------------------------------------------------------------------------
        '20200901- Added Category to Transmit Log Format_v20200901
        '-----------------------------------------------------------------------------------------------
        Public Function FormatTransmitLog_v20200901(pv_strAppendBlob As String _
                                                    , pv_AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo _
                                                    , pv_ClientId As String _
                                                    , pv_dtDateHeaders As DataTable _
                                                    , pv_lstOfString As List(Of String) _
                                                    , pv_strCategory As String) As String
            ' Transmit variant: the same empty-list rule applies, but each item is a single
            ' message string and the category is shared by all lines.
            Dim strRetMsg As String = ""

            If pv_lstOfString.Count > 0 Then
                strRetMsg = WriteTransmitLog_v20200901(pv_strAppendBlob, pv_AppInfo, pv_ClientId, pv_dtDateHeaders, pv_lstOfString, pv_strCategory)
            End If

            Return strRetMsg
        End Function
        Private Function WriteTransmitLog_v20200901(pv_strAppendBlob As String _
                                                    , pv_Appinfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo _
                                                    , pv_ClientId As String _
                                                    , pv_dtDateHeaders As DataTable _
                                                    , pv_lstOfString As List(Of String) _
                                                    , pv_strCategory As String) As String
            'Passed a list of strings that contains the msg to log.  Multiple RichTextBoxes can be passed
            'and each one has a list of text lines
            Dim strSysDate As String
            Dim strSysTime As String
            Dim myDelimiter As String
            Dim strRetMsg As String = ""
            '--------------------------------------------------

            strSysDate = Now.ToShortDateString
            strSysTime = Now.ToShortTimeString
            myDelimiter = "|"

            Try
                ' Same client id fallback as the generic writer; this format has no employee
                ' field.
                If Trim(pv_ClientId) = "" Then pv_ClientId = myRLCloudLibAPIUtilities.Db_ExpayRegistry("GetSetting", "ClientId", "").ToString()
                If Trim(pv_ClientId) = "" Then pv_ClientId = "NoClientId"
                Dim lstFinalLogMsg As New List(Of String)
                Dim myStringBuilder As New StringBuilder

                For Each LineItem In pv_lstOfString
                    myStringBuilder.Append(pv_strAppendBlob)
                    'sysDate  sysTime Client Id Emp Id  Net Doman, UserName, Machine Name, IPAddres , AppVersion, App Path and Log Message
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(strSysDate)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(strSysTime)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_ClientId)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_UserDomainName)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_UserName)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_MachineName)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(m_lstOfIPAddresses.FirstOrDefault())
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_Appinfo.Version.ToString)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_Appinfo.DirectoryPath.ToString)
                    myStringBuilder.Append(myDelimiter)

                    ' Check date, period end and ticket number come from row 0 of the header table
                    ' on every line. An empty table, a missing column or a null value throws, and
                    ' the exception is rethrown.
                    myStringBuilder.Append(CDate(pv_dtDateHeaders.Rows(0).Item("CheckDate")).ToShortDateString)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(CDate(pv_dtDateHeaders.Rows(0).Item("PeriodEndDate")).ToShortDateString)
                    myStringBuilder.Append(myDelimiter)
                    ' CLng rounds a fractional value to the nearest even integer on a tie, e.g.
                    ' 12.5 becomes 12 and 13.5 becomes 14.
                    myStringBuilder.Append(CLng(pv_dtDateHeaders.Rows(0).Item("JobTicketNbr")).ToString)
                    myStringBuilder.Append(myDelimiter)

                    'send the log msg
                    myStringBuilder.Append(LineItem)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(pv_strCategory)
                    myStringBuilder.Append(myDelimiter)
                    myStringBuilder.Append(vbCrLf)
                    lstFinalLogMsg.Add(myStringBuilder.ToString)

                    myStringBuilder.Clear()
                Next
                Dim strMsg As String = ""

                strMsg = myRLCloudLibAPI.CloudAppend(pv_strAppendBlob, lstFinalLogMsg)
                If strMsg.Contains("Error") Then
                    strRetMsg = "Error in myRLCloudLibAPI.CloudAppend- " & strMsg
                    Return strRetMsg
                End If
            Catch ex As Exception
                strRetMsg = "Error in RLCloudAPILib.clsLogFormat.WriteExpayLog_v20200901- " & ex.Message
                Throw New Exception("Error in RLCloudAPILib.clsLogFormat.WriteExpayLog_v20200901- " & ex.Message)
            End Try
            Return strRetMsg
        End Function
        ''' <summary>
        ''' Fifteen entries in the same order as the fields each transmit line writes, with check
        ''' date, period end and transmit id placed before message and category.
        ''' </summary>
        Public ReadOnly Property LogSchema_Transmit() As List(Of List(Of String))
            'Reference this property for the design of the log table
            'Data fields are 0- Field Name, 1-Field Size and 2- Field Label used for DataGridView headers
            Get
                Dim lstRetVal As New List(Of List(Of String))
                Dim lstSingleDef As New List(Of String)
                lstSingleDef.Add("LOGN02")
                lstSingleDef.Add("128")
                lstSingleDef.Add("Log Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("SDAT02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Sys Date")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("STIM02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Sys Time")
                lstRetVal.Add(lstSingleDef)


                lstSingleDef = New List(Of String)
                lstSingleDef.Add("CLNT02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Client Id")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("NDOM02")
                lstSingleDef.Add("64")
                lstSingleDef.Add("Net Domain")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("USER02")
                lstSingleDef.Add("64")
                lstSingleDef.Add("User Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("MACH02")
                lstSingleDef.Add("64")
                lstSingleDef.Add("Machine Name")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("IPAD02")
                lstSingleDef.Add("32")
                lstSingleDef.Add("IP Address")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("VERS02")
                lstSingleDef.Add("32")
                lstSingleDef.Add("App Version")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("PATH02")
                lstSingleDef.Add("64")
                lstSingleDef.Add("App Path")
                lstRetVal.Add(lstSingleDef)


                lstSingleDef = New List(Of String)
                lstSingleDef.Add("CDAT02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Check Date")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("PDAT02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("PE Date")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("TRID02")
                lstSingleDef.Add("5")
                lstSingleDef.Add("Transmit Id")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("LMSG02")
                lstSingleDef.Add("256")
                lstSingleDef.Add("Message")
                lstRetVal.Add(lstSingleDef)

                lstSingleDef = New List(Of String)
                lstSingleDef.Add("LCAT02")
                lstSingleDef.Add("10")
                lstSingleDef.Add("Category")
                lstRetVal.Add(lstSingleDef)


                Return lstRetVal
            End Get
        End Property
        ''' <summary>
        ''' Resolves the local host name and keeps only IPv4 addresses in the order DNS returns
        ''' them; any lookup failure silently gives an empty list.
        ''' </summary>
        Private Function GetIPAddress() As List(Of String)
            Dim lstRetVal As New List(Of String)
            Try
                Dim strHostName As String

                strHostName = System.Net.Dns.GetHostName()
                Dim myHostEntry = Dns.GetHostEntry(strHostName)

                For Each ip As IPAddress In myHostEntry.AddressList
                    If ip.AddressFamily = AddressFamily.InterNetwork Then

                        lstRetVal.Add(ip.ToString())
                    End If
                Next
            Catch ex As Exception

            End Try

            Return lstRetVal
        End Function

    End Class
End Module
