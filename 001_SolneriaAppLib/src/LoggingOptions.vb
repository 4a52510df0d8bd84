Option Explicit On
Option Strict On

Imports System.IO
Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' Settings for log level, console output, temp cleanup and log delivery, filled either from an XML
''' file or from a preset type.
''' </summary>
Public Class LoggingOptions
    Inherits CGeneric(Of LoggingOptions)


#Region " Properties "
    Public LoggingOptionsXmlFilepath As String

    '... The Max Log Level - to leave off any unwanted IN DEV details when in PROD mode.
    Public LogLevelMax As AppLogMessageLevels

    '.... WINAPP only - stream contents of the log to the App Console as we write to it.
    Public LogToConsole As Boolean

    '.... WINAPP only - delete the users App Temp folderpath that may contain all of the Apps temp log files and other temp files and folders thoughout the day till the app finally closes. 
    Public DeleteUsersAppTempFolderpathOnClose As Boolean

    '... Log Delivery Method - ALL MethodS - internal and external
    Public DeliveryMethod As AppLogDeliveryMethods

    '... Do we deliver the final log file if SUCCESS or only FAILURE.
    Public DeliveryOnlyOnFailure As Boolean

    '... Do we send REAL TIME level 4 alerts only or also real time results of everything we deliver.
    Public DeliveryWithAlerts As Boolean

    '... If deliver via FOLDER - we identify the folderpath to copy the final log file.
    Public DeliveryFolderpath As String

    '... If deliver via EMAIL - we identify the EMAIL recipient for the final log file.
    Public DeliverySMTPSendEmailTo As String = "logrecipient1@mail.example;logrecipient2@mail.example"
    Public DeliverySMTPSendEmailFrom As String = "logsender@mail.example"

#End Region


    ''' <summary>
    ''' The SMTP field initialisers run before this body, so those values are in place before the
    ''' XML load. The delivery folder is created only if a non-blank path results.
    ''' </summary>
    Sub New(ByVal pv_LoggingOptionsXmlFilepath As String)
        Try
            LoggingOptionsXmlFilepath = pv_LoggingOptionsXmlFilepath
            LoadFromXmlFilepath(pv_LoggingOptionsXmlFilepath)

            '... Create required folderpaths based on type.
            If Not String.IsNullOrWhiteSpace(DeliveryFolderpath) Then
                CreateDeliveryFolderpath()
            End If

        Catch ex As Exception
            ex.Data.Add("pv_LoggingOptionsXmlFilepath", pv_LoggingOptionsXmlFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' A type not listed below leaves every field at its default: False flags, zero-valued enums
    ''' and a Nothing folder path, so no folder is created.
    ''' </summary>
    Sub New(ByVal pv_LoggingOptionsType As LoggingOptionsTypes)
        Try
            '.... Set the specific options for this type.
            Select Case pv_LoggingOptionsType
                ' In-house console runs deliver every log, while both WinApp presets deliver only
                ' on failure.
                Case LoggingOptionsTypes.ConsoleAppInHouse
                    LogLevelMax = AppLogMessageLevels.Level_0
                    LogToConsole = False
                    DeleteUsersAppTempFolderpathOnClose = False
                    DeliveryMethod = AppLogDeliveryMethods.SMTP
                    DeliveryOnlyOnFailure = False
                    DeliveryWithAlerts = False
                    ' The folder is created during construction, so an unreachable share makes
                    ' this constructor throw.
                    DeliveryFolderpath = "\\fileserver.example\DataIn\Working\Logs"
                Case LoggingOptionsTypes.WinAppInHouse
                    LogLevelMax = AppLogMessageLevels.Level_0
                    LogToConsole = False
                    DeleteUsersAppTempFolderpathOnClose = False
                    DeliveryMethod = AppLogDeliveryMethods.SMTP
                    DeliveryOnlyOnFailure = True
                    DeliveryWithAlerts = False
                    DeliveryFolderpath = "\\fileserver.example\DataIn\Working\Logs"
                Case LoggingOptionsTypes.WinAppAtClient
                    LogLevelMax = AppLogMessageLevels.Level_0
                    LogToConsole = False
                    DeleteUsersAppTempFolderpathOnClose = False
                    DeliveryMethod = AppLogDeliveryMethods.AzCloud
                    DeliveryOnlyOnFailure = True
                    DeliveryWithAlerts = False
                    ' The empty path skips folder creation for cloud delivery.
                    DeliveryFolderpath = ""
            End Select

            '... Create required folderpaths based on type.
            If Not String.IsNullOrWhiteSpace(DeliveryFolderpath) Then
                CreateDeliveryFolderpath()
            End If
        Catch ex As Exception
            ex.Data.Add("pv_LoggingOptionsType", pv_LoggingOptionsType.ToString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Public so it can be rerun after DeliveryFolderpath changes. CreateDirectory also creates
    ''' missing parent folders, and an existing folder is left as is.
    ''' </summary>
    Public Sub CreateDeliveryFolderpath()
        Try
            If String.IsNullOrWhiteSpace(DeliveryFolderpath) Then
                Throw New ArgumentException("DeliveryFolderpath has not been set.")
            End If
            Try
                If Not Directory.Exists(DeliveryFolderpath) Then
                    Directory.CreateDirectory(DeliveryFolderpath)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Could not create folder <{0}>.", DeliveryFolderpath) & Environment.NewLine & xGetExceptionInfo(ex, ""))
            End Try
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
