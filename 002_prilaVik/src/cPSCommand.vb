Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Public Class CPSCommand
Public m_iError As Long
Public m_strError As String
Public m_iResultCount As Long

Dim m_colCommandResults As System.Collections.ObjectModel.Collection(Of PSObject)
Dim m_objCommandResult As PSObject

Sub Init()

    goDebug.lPrint("CPSCommand - Init", 20)
    m_iError = 0
    m_strError = ""
    m_iResultCount = 0

End Sub

Sub GetPSObject(ByVal iObject As Long)

    goDebug.lPrint("CPSCommand - GetPSObject - iObject = " & Str$(iObject), 20)
    m_iError = 0

    On Error GoTo ErrorProcess

    m_objCommandResult = m_colCommandResults.Item(iObject)

    Exit Sub

ErrorProcess:
    m_iError = Err.Number
    m_strError = Err.Description
    m_objCommandResult = Nothing

End Sub

Function strPSObjectValue(ByVal strPropertyName As String) As String

    goDebug.lPrint("CPSCommand - strPSObjectValue = " & strPropertyName, 20)
    m_iError = 0

    On Error GoTo ErrorProcess

    strPSObjectValue = (m_objCommandResult.Properties(strPropertyName)).Value.ToString

    Exit Function

ErrorProcess:
    m_iError = Err.Number
    m_strError = Err.Description
    strPSObjectValue = ""

End Function

Sub ExecPSCommand(ByVal strCommand As String)

    goDebug.lPrint("CPSCommand - ExecPSCommand - strCommand = " & strCommand, 20)

    On Error GoTo ErrorProcess

    Dim objSnapIn As System.Management.Automation.PSSnapInInfo
    Dim objRunSpace As System.Management.Automation.Runspaces.Runspace
    Dim objRIC As System.Management.Automation.RunspaceInvoke
    Dim objRSC As System.Management.Automation.Runspaces.RunspaceConfiguration
    Dim objWarning As System.Management.Automation.Runspaces.PSSnapInException

    objRSC = RunspaceConfiguration.Create()
    ' This loads the Exchange Management Shell PSSnapIn
    objSnapIn = objRSC.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.Admin", objWarning)

    ' Creating and open a new Runspace bases on the RunspaceConfiguration.
    objRunSpace = RunspaceFactory.CreateRunspace(objRSC)
    objRunSpace.Open()
    ' Creating a new RunspaceInvoke object that is used to invoke the PowerShell commands.
    objRIC = New System.Management.Automation.RunspaceInvoke(objRunSpace)
    ' The Collection is used to retrieve the return value of the cmdlet/PowerShell script.
    ' Cleared first, so a failed command leaves no results of the one before.
    m_colCommandResults = Nothing
    m_objCommandResult = Nothing
    m_colCommandResults = objRIC.Invoke(strCommand)
    ' The runspace serves this one command.
    objRunSpace.Dispose()

    If m_colCommandResults IsNot Nothing Then
        m_iResultCount = m_colCommandResults.Count()
        goDebug.lPrint("CPSCommand - ExecPSCommand - m_iResultCount = " & Str$(m_iResultCount), 20)
        Return
    Else
        m_iResultCount = 0
        goDebug.lPrint("CPSCommand - ExecPSCommand - m_colCommandResults Is Nothing", 20)
    End If

    Exit Sub

ErrorProcess:
    m_iError = Err.Number
    m_strError = Err.Description
    goDebug.lPrint("CPSCommand - ErrorProcess = " & m_strError, 20)
    Resume Next

End Sub

End Class
