' Plain stand-in for the Windows PowerShell hosting API with the mail server admin snap-in (the
' served package lacks these classes and does not run here, and the snap-in's commands manage mail
' servers): the members that part 002 calls. With the admin snap-in added, a runspace answers
' "Get-<Noun> [-<Column> <value> ...]" from the file <Noun>.csv in the folder that the environment
' variable PS_SNAPIN_DATA names (else the current folder): one object per row, the first line
' naming the properties, keeping the rows whose column equals each value given, ignoring case.
Imports System.Collections.ObjectModel
Imports System.Management.Automation.Runspaces

Namespace System.Management.Automation

    Public Class PSSnapInInfo
    End Class

    Public Class PSPropertyInfo
        Private ReadOnly m_oValue As Object

        Friend Sub New(ByVal oValue As Object)
            m_oValue = oValue
        End Sub

        Public ReadOnly Property Value() As Object
            Get
                Return m_oValue
            End Get
        End Property
    End Class

    ''' <summary>An object's properties by name, ignoring case; Nothing for a name it lacks.</summary>
    Public Class PSMemberInfoCollection
        Private ReadOnly m_colProperties As New Dictionary(Of String, PSPropertyInfo)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As PSPropertyInfo
            Get
                Dim oProperty As PSPropertyInfo = Nothing
                m_colProperties.TryGetValue(name, oProperty)
                Return oProperty
            End Get
        End Property

        Friend Sub Add(ByVal name As String, ByVal value As Object)
            m_colProperties(name) = New PSPropertyInfo(value)
        End Sub
    End Class

    Public Class PSObject
        Private ReadOnly m_colProperties As New PSMemberInfoCollection

        Public ReadOnly Property Properties() As PSMemberInfoCollection
            Get
                Return m_colProperties
            End Get
        End Property
    End Class

    Public Class RunspaceInvoke
        Private ReadOnly m_oRunspace As Runspace

        Public Sub New(ByVal runspace As Runspace)
            m_oRunspace = runspace
        End Sub

        ''' <summary>
        ''' Unlike PowerShell, which runs any script, this stub answers only Get- commands read from
        ''' CSV files, returns every property value as a string, and throws plain Exception rather
        ''' than PowerShell's own error types.
        ''' </summary>
        Public Function Invoke(ByVal command As String) As Collection(Of PSObject)
            Dim aWords As List(Of String) = SplitCommand(command)
            Dim strName As String = If(aWords.Count > 0, aWords(0), "")
            Dim strFolder As String = Environment.GetEnvironmentVariable("PS_SNAPIN_DATA")
            Dim strFile As String = IO.Path.Combine(If(String.IsNullOrEmpty(strFolder), ".", strFolder), Mid(strName, 5) & ".csv")

            If Not (m_oRunspace.m_oConfiguration.m_bAdminSnapIn AndAlso strName.StartsWith("Get-", StringComparison.OrdinalIgnoreCase) _
                    AndAlso IO.File.Exists(strFile)) Then
                Throw New Exception("The term '" & strName & "' is not recognized as the name of a cmdlet, function, script file, or operable program. Check the spelling of the name, or if a path was included, verify that the path is correct and try again.")
            End If

            Using oParser As New FileIO.TextFieldParser(strFile)
                oParser.SetDelimiters(",")
                Dim aColumns() As String = oParser.ReadFields()
                Dim aFilter As New Dictionary(Of Integer, String)
                For iWord As Integer = 1 To aWords.Count - 1 Step 2
                    Dim strParameter As String = aWords(iWord).TrimStart("-"c)
                    Dim iColumn As Integer = Array.FindIndex(aColumns, Function(c) String.Equals(c, strParameter, StringComparison.OrdinalIgnoreCase))
                    If Not aWords(iWord).StartsWith("-") OrElse iColumn < 0 Then
                        Throw New Exception("A parameter cannot be found that matches parameter name '" & strParameter & "'.")
                    End If
                    aFilter(iColumn) = aWords(iWord + 1)
                Next

                Dim colResults As New Collection(Of PSObject)
                Do While Not oParser.EndOfData
                    Dim aFields() As String = oParser.ReadFields()
                    If aFilter.All(Function(f) String.Equals(aFields(f.Key), f.Value, StringComparison.OrdinalIgnoreCase)) Then
                        Dim oRow As New PSObject
                        For iColumn As Integer = 0 To aColumns.Length - 1
                            oRow.Properties.Add(aColumns(iColumn), aFields(iColumn))
                        Next
                        colResults.Add(oRow)
                    End If
                Loop
                Return colResults
            End Using
        End Function

        ''' <summary>Splits a command line into words at blanks, keeping quoted text together.</summary>
        Private Shared Function SplitCommand(ByVal command As String) As List(Of String)
            Dim aWords As New List(Of String)
            Dim oMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(command, "\s*(?:""([^""]*)""|'([^']*)'|(\S+))")
            Do While oMatch.Success
                aWords.Add(oMatch.Groups(1).Value & oMatch.Groups(2).Value & oMatch.Groups(3).Value)
                oMatch = oMatch.NextMatch()
            Loop
            Return aWords
        End Function
    End Class

End Namespace

Namespace System.Management.Automation.Runspaces

    Public Class PSSnapInException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class RunspaceConfiguration
        Friend Const cstrAdminSnapIn As String = "Microsoft.Exchange.Management.PowerShell.Admin"
        Friend m_bAdminSnapIn As Boolean

        Public Shared Function Create() As RunspaceConfiguration
            Return New RunspaceConfiguration
        End Function

        ''' <summary>Adds the admin snap-in; any other name is not installed here.</summary>
        Public Function AddPSSnapIn(ByVal name As String, ByRef warning As PSSnapInException) As PSSnapInInfo
            If Not String.Equals(name, cstrAdminSnapIn, StringComparison.OrdinalIgnoreCase) Then
                Throw New PSSnapInException("The Windows PowerShell snap-in '" & name & "' is not installed on this machine.")
            End If
            m_bAdminSnapIn = True
            Return New PSSnapInInfo
        End Function
    End Class

    Public Class Runspace
        Implements IDisposable

        Friend ReadOnly m_oConfiguration As RunspaceConfiguration

        Friend Sub New(ByVal oConfiguration As RunspaceConfiguration)
            m_oConfiguration = oConfiguration
        End Sub

        ''' <summary>
        ''' Opening does nothing in this stub, whereas the real Open starts the runspace so it can
        ''' run commands.
        ''' </summary>
        Public Sub Open()
        End Sub

        ''' <summary>Nothing is held open here to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class RunspaceFactory
        Public Shared Function CreateRunspace(ByVal runspaceConfiguration As RunspaceConfiguration) As Runspace
            Return New Runspace(runspaceConfiguration)
        End Function
    End Class

End Namespace
