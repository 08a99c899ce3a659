''' <summary>
''' A connector that fetches position data from a product: Init, then GetData, then Disconnect.
''' LastError is 0 when the last call succeeded.
''' </summary>
Public Interface STLBContracts
    Enum ESTLBError
        CouldNotStartSession = 1
        CouldNotExportData = 2
        CouldNotInitializeBrowser = 3
    End Enum

    Function Init() As Boolean
    Function GetData() As String
    Function LastError() As Integer
    Sub Disconnect()
End Interface

''' <summary>
''' The online connector: logs in with LoginData and repeats GetData until IsReady.
''' </summary>
Public Interface STLBContractsOnline
    Inherits STLBContracts
    Sub LoginData(user As String, pass As String)
    Property Lng As String
    ReadOnly Property GuiURL As Uri
    ReadOnly Property IsReady As Boolean
    ReadOnly Property ErrorsList As IList(Of String)
End Interface
