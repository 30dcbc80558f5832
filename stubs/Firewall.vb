' Stand-in for Windows Firewall, for machines without it (no COM there): CreateObject("HNetCfg.FwPolicy2")
' and CreateObject("HNetCfg.FWRule") make these classes by their ProgId. Only the members the programs call
' are here. The rules are kept in the plain text file firewall-rules.txt in the working directory, one rule
' a line, read on each access and written on each change, so the programs started from one folder share it.
Imports System.Runtime.InteropServices

''' <summary>
''' CurrentProfileTypes is fixed at 2 here, whatever network is in use, whereas Windows reports the
''' bitmask of the profiles active at the moment.
''' </summary>
<ProgId("HNetCfg.FwPolicy2")>
Public Class FwPolicy2
    Public ReadOnly Property Rules As New FwRules
    ' NET_FW_PROFILE2_PRIVATE
    Public ReadOnly Property CurrentProfileTypes As Integer = 2
End Class

Public Class FwRules
    Implements IEnumerable
    Public Const FileName As String = "firewall-rules.txt"

    Private Function Load() As List(Of FWRule)
        Dim list As New List(Of FWRule)
        If IO.File.Exists(FileName) Then
            For Each line As String In IO.File.ReadAllLines(FileName)
                If line <> "" Then list.Add(New FWRule(line, Me))
            Next
        End If
        Return list
    End Function

    Private Sub Save(ByVal list As List(Of FWRule))
        IO.File.WriteAllLines(FileName, list.ConvertAll(Function(r) r.ToLine()).ToArray())
    End Sub

    ' Enumerates a copy, so a rule may be removed inside the loop.
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Load().GetEnumerator()
    End Function

    Public Sub Add(ByVal rule As FWRule)
        Dim list As List(Of FWRule) = Load()
        list.Add(rule)
        Save(list)
        rule.Attach(Me)
    End Sub

    Public Sub Remove(ByVal name As String)
        Dim list As List(Of FWRule) = Load()
        list.RemoveAll(Function(r) r.Name = name)
        Save(list)
    End Sub

    ' What Windows throws for a rule name that is not there.
    Private Shared Function NotFound() As COMException
        Return New COMException("The system cannot find the file specified. (Exception from HRESULT: 0x80070002)", &H80070002)
    End Function

    Public Function Item(ByVal name As String) As FWRule
        For Each rule As FWRule In Load()
            If rule.Name = name Then Return rule
        Next
        Throw NotFound()
    End Function

    Friend Sub Update(ByVal storedName As String, ByVal rule As FWRule)
        Dim list As List(Of FWRule) = Load()
        Dim i As Integer = list.FindIndex(Function(r) r.Name = storedName)
        If i < 0 Then Throw NotFound()
        list(i) = rule
        Save(list)
    End Sub
End Class

<ProgId("HNetCfg.FWRule")>
Public Class FWRule
    Private ReadOnly Values As New Dictionary(Of String, String)
    Private Owner As FwRules
    Private StoredName As String

    Public Sub New()
    End Sub

    Friend Sub New(ByVal line As String, ByVal rules As FwRules)
        For Each pair As String In line.Split(ControlChars.Tab)
            Dim i As Integer = pair.IndexOf("="c)
            Values(pair.Substring(0, i)) = pair.Substring(i + 1)
        Next
        Attach(rules)
    End Sub

    Friend Sub Attach(ByVal rules As FwRules)
        Owner = rules
        StoredName = Name
    End Sub

    Friend Function ToLine() As String
        Dim pairs As New List(Of String)
        For Each pair As KeyValuePair(Of String, String) In Values
            pairs.Add(pair.Key & "=" & pair.Value)
        Next
        Return String.Join(ControlChars.Tab, pairs)
    End Function

    Private Function Read(ByVal key As String) As String
        If Values.ContainsKey(key) Then Return Values(key)
        Return ""
    End Function

    ' A rule got from Rules writes each change through to the file.
    Private Sub Write(ByVal key As String, ByVal value As Object)
        Values(key) = CStr(value)
        If Owner IsNot Nothing Then
            Owner.Update(StoredName, Me)
            StoredName = Name
        End If
    End Sub

    Public Property Name As String
        Get
            Return Read("Name")
        End Get
        Set(ByVal value As String)
            Write("Name", value)
        End Set
    End Property
    Public Property Description As String
        Get
            Return Read("Description")
        End Get
        Set(ByVal value As String)
            Write("Description", value)
        End Set
    End Property
    Public Property ApplicationName As String
        Get
            Return Read("ApplicationName")
        End Get
        Set(ByVal value As String)
            Write("ApplicationName", value)
        End Set
    End Property
    Public Property Grouping As String
        Get
            Return Read("Grouping")
        End Get
        Set(ByVal value As String)
            Write("Grouping", value)
        End Set
    End Property
    Public Property RemotePorts As String
        Get
            Return Read("RemotePorts")
        End Get
        Set(ByVal value As String)
            Write("RemotePorts", value)
        End Set
    End Property
    Public Property RemoteAddresses As String
        Get
            Return Read("RemoteAddresses")
        End Get
        Set(ByVal value As String)
            Write("RemoteAddresses", value)
        End Set
    End Property
    Public Property Enabled As Boolean
        Get
            Return Read("Enabled") = CStr(True)
        End Get
        Set(ByVal value As Boolean)
            Write("Enabled", value)
        End Set
    End Property
    Public Property Protocol As Integer
        Get
            ' A rule with no protocol set reads as 0 in this stub, whereas a new Windows rule
            ' reports 256, meaning any protocol.
            Return CInt(Val(Read("Protocol")))
        End Get
        Set(ByVal value As Integer)
            Write("Protocol", value)
        End Set
    End Property
    Public Property Profiles As Integer
        Get
            Return CInt(Val(Read("Profiles")))
        End Get
        Set(ByVal value As Integer)
            Write("Profiles", value)
        End Set
    End Property
    Public Property Action As Integer
        Get
            Return CInt(Val(Read("Action")))
        End Get
        Set(ByVal value As Integer)
            Write("Action", value)
        End Set
    End Property
    Public Property Direction As Integer
        Get
            ' A rule with no direction set reads as 0 in this stub, which is no valid direction,
            ' whereas a new Windows rule defaults to inbound, 1.
            Return CInt(Val(Read("Direction")))
        End Get
        Set(ByVal value As Integer)
            Write("Direction", value)
        End Set
    End Property
End Class
