''' <summary>
''' What an Expay file name says the file is. Unknown is a name that is neither form.
''' </summary>
Public Enum ExpayFileTypes
    Unknown = 0
    Expay = 1       'A client transmission: <ClientId>-Expay-<TransmissionId>.zip
    ExpayDb = 2     'An Expay database: <ClientId>-Expay.mdb (or .solneria)
End Enum

''' <summary>
''' Report viewer XML files. None names no report viewer file.
''' </summary>
Public Enum RptVwrXmlFileTypes
    None = 0
End Enum

Public Enum SolneriaFileCategories
    Expay = 1
    RptVwr = 2
End Enum

Public Enum RemoteLocations
    Ftp = 1
    AzCloud = 2
End Enum

Public Enum RemoteOperations
    Download = 1
    Upload = 2
End Enum
