' Holds one observed process (ID, name, path, hash and command line) plus the details kept in the
' snapshot history, all marked for data-contract serialization. The long constructor chains to the
' short one for the five core fields, then copies the history values as given. The read-only Is...
' checks classify the process by comparing its name or path against shared string tables or fixed
' fragments. Equals and GetHashCode use only name, path and hash, so items that differ just in ID,
' command line or history details still compare equal.
Imports System.Runtime.Serialization

#Region "Objects"
<DataContract()> _
Public Class ProcessItem
    Inherits Object

    ''' <summary>
    ''' Backing fields for the five core properties; m_processName, m_processPath and m_processHash
    ''' also decide equality and the hash code.
    ''' </summary>
    Private m_processID As Int32
    Private m_processName As String
    Private m_processPath As String
    Private m_processHash As String
    Private m_commandLine As String

    ''' <summary>
    ''' Names matched whole and case-insensitively by IsSystemProcess; the name only has to equal
    ''' one entry.
    ''' </summary>
    Private Shared systemProcessNames As String() =
        {
            "", "", "", "", "", "", "", "", "", "",
            "", "", String.Empty
        }

    ''' <summary>
    ''' Prefixes tested by IsProgramFilesProcess with String.StartsWith(String), which is
    ''' case-sensitive and uses the current culture.
    ''' </summary>
    Private Shared programFilesPaths As String() =
        {
            "", "", "", ""
        }

    ''' <summary>
    ''' Prefixes tested the same way by IsSystem32Process.
    ''' </summary>
    Private Shared system32Paths As String() =
        {
            "", "", "", "", "", "", "", "", "", "",
            "", ""
        }

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProcessItem"/> class.
    ''' </summary>
    ''' <param name="processID__1">The process ID.</param>
    ''' <param name="processName__2">Name of the process.</param>
    ''' <param name="processPath__3">The process path.</param>
    ''' <param name="processHash__4">The process hash.</param>
    ''' <param name="commandLine__5">The process command line.</param>
    Public Sub New(ByRef processID__1 As Int32, ByVal processName__2 As String, ByVal processPath__3 As String, ByVal processHash__4 As String, ByVal commandLine__5 As String)
        ' processID__1 is declared ByRef but only read here, so the caller's variable is left as
        ' it was.
        Me.ProcessID = processID__1
        Me.ProcessName = processName__2
        Me.ProcessPath = processPath__3
        Me.ProcessHash = processHash__4
        Me.CommandLine = commandLine__5
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProcessItem"/> class with the details of the snapshot history.
    ''' </summary>
    Public Sub New(ByVal snapshotTime As DateTime, ByVal userName As String, ByVal analysisResult As String, ByVal fileTypeValue As Integer,
                   ByVal processID As Int32, ByVal processName As String, ByVal processPath As String, ByVal processHash As String,
                   ByVal publisher As String, ByVal commandLine As String, ByVal fileSizeValue As ULong, ByVal parentProcessID As Int32,
                   ByVal parentName As String, ByVal parentPath As String, ByVal manuallyAllowed As Integer, ByVal falsePositive As Integer,
                   ByVal scanResultValue As Integer, ByVal scanDate As DateTime, ByVal threatsDetected As Integer, ByVal engineCount As Integer,
                   ByVal falsePositives As Integer, ByVal composite As Double)
        ' Chaining first sets ProcessID, ProcessName, ProcessPath, ProcessHash and CommandLine;
        ' the remaining assignments copy history values with no checks or conversion.
        Me.New(processID, processName, processPath, processHash, commandLine)
        Me.User = userName
        Me.Action = analysisResult
        Me.FileType = fileTypeValue
        Me.ProcessPublisher = publisher
        Me.FileSize = fileSizeValue
        Me.ParentProcessName = parentName
        Me.ParentProcessPath = parentPath
        Me.UserManuallyAllowed = manuallyAllowed
        Me.UserFalsePositive = falsePositive
        Me.ScanResult = scanResultValue
        Me.VTScanDate = scanDate
        Me.VTThreatsDetected = threatsDetected
        Me.VTEngineCount = engineCount
        Me.VTFalsePositives = falsePositives
        Me.VoodooAiComposite = composite
    End Sub

    ' The details kept in the snapshot history
    <DataMember()> Public Property User As String
    <DataMember()> Public Property Action As String
    <DataMember()> Public Property FileType As Integer
    <DataMember()> Public Property ProcessPublisher As String
    <DataMember()> Public Property FileSize As ULong
    <DataMember()> Public Property ParentProcessName As String
    <DataMember()> Public Property ParentProcessPath As String
    <DataMember()> Public Property UserManuallyAllowed As Integer
    <DataMember()> Public Property UserFalsePositive As Integer
    <DataMember()> Public Property ScanResult As Integer
    <DataMember()> Public Property VTScanDate As DateTime
    <DataMember()> Public Property VTThreatsDetected As Integer
    <DataMember()> Public Property VTEngineCount As Integer
    <DataMember()> Public Property VTFalsePositives As Integer
    <DataMember()> Public Property VoodooAiComposite As Double

    ''' <summary>
    ''' Gets or sets the process ID
    ''' </summary>
    <DataMember()> _
    Public Property ProcessID() As Int32
        Get
            Return Me.m_processID
        End Get
        Set(ByVal value As Int32)
            Me.m_processID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the process name.
    ''' </summary>
    <DataMember()> _
    Public Property ProcessName() As String
        Get
            Return Me.m_processName
        End Get
        Set(ByVal value As String)
            Me.m_processName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the process path.
    ''' </summary>
    ''' <value>The process path.</value>
    <DataMember()> _
    Public Property ProcessPath() As String
        Get
            Return Me.m_processPath
        End Get
        Set(ByVal value As String)
            Me.m_processPath = value
        End Set
    End Property

    ''' <summary>
    ''' The process hash
    ''' </summary>
    <DataMember()> _
    Public Property ProcessHash() As String
        Get
            Return Me.m_processHash
        End Get
        Set(ByVal value As String)
            Me.m_processHash = value
        End Set
    End Property

    ''' <summary>
    ''' The process command line with arguments
    ''' </summary>
    <DataMember()> _
    Public Property CommandLine() As String
        Get
            Return Me.m_commandLine
        End Get
        Set(ByVal value As String)
            Me.m_commandLine = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True on the first entry equal to ProcessName ignoring case, otherwise False;
    ''' ProcessName must not be Nothing, because Equals is called on it.
    ''' </summary>
    Public ReadOnly Property IsSystemProcess As Boolean
        Get
            For Each filePath As String In systemProcessNames
                If Me.ProcessName.Equals(filePath, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' ProcessPath must not be Nothing, because StartsWith is called on it; the first matching
    ''' prefix ends the loop with True.
    ''' </summary>
    Public ReadOnly Property IsProgramFilesProcess As Boolean
        Get
            For Each filePath As String In programFilesPaths
                If Me.ProcessPath.StartsWith(filePath) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same loop as IsProgramFilesProcess, run over system32Paths.
    ''' </summary>
    Public ReadOnly Property IsSystem32Process As Boolean
        Get
            For Each filePath As String In system32Paths
                If Me.ProcessPath.StartsWith(filePath) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This and the checks below are substring tests on ProcessPath with String.Contains, which is
    ''' ordinal and case-sensitive, so a fragment must match the path's casing exactly.
    ''' </summary>
    Public ReadOnly Property IsMSIProcess As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsWScript As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsCScript As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsRundll32 As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsRegEdit As Boolean
        Get
            ' Or, unlike OrElse, evaluates both Contains calls even when the first is True; the
            ' result is the same, only without the short-circuit.
            Return Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsRegSvr As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsCmd As Boolean
        Get
            Return Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsPowerShell As Boolean
        Get
            Return Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsCopy As Boolean
        Get
            ' Two-stage test: a path that fails the prefix check returns False before either
            ' fragment is looked for.
            If Me.ProcessPath.StartsWith("") = False Then Return False
            Return Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsTaskKill As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsTsKill As Boolean
        Get
            Return Me.ProcessPath.Contains("")
        End Get
    End Property

    Public ReadOnly Property IsJava As Boolean
        Get
            ' True when any of the four fragments occurs in the path; all four are evaluated
            ' because Or does not short-circuit.
            Return Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("") Or Me.ProcessPath.Contains("")
        End Get
    End Property


    ''' <summary>
    ''' Returns a <see cref="String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="String" /> that represents this instance.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' Only the path is shown, so two items with the same path but different hashes print
        ' alike.
        Return Me.ProcessPath
    End Function

    ''' <summary>
    ''' Determines whether the specified <see cref="System.Object" />, is equal to this instance.
    ''' </summary>
    ''' <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
    ''' <returns>
    '''   <c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.
    ''' </returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        ' Exact runtime types must match, so an instance of a derived class never equals a
        ' ProcessItem, even with identical fields.
        If Not Me.GetType() Is obj.GetType() Then
            Return False
        End If

        ' The cast cannot fail after the type check, and it routes to the typed overload so both
        ' Equals paths share one rule.
        Return Me.Equals(DirectCast(obj, ProcessItem))
    End Function

    ''' <summary>
    ''' Determines whether the specified process item is equal to this instance.
    ''' </summary>
    ''' <param name="other">The other ProcessItem.</param>
    Public Overloads Function Equals(ByVal other As ProcessItem) As Boolean
        ' VB's string <> treats Nothing and an empty string as equal; other must not be Nothing,
        ' because its members are read directly.
        If (Me.ProcessName <> other.ProcessName) Then
            Return False
        End If

        If (Me.ProcessPath <> other.ProcessPath) Then
            Return False
        End If

        If (Me.ProcessHash <> other.ProcessHash) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Gets the hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Mixes the same three fields Equals compares, so equal items hash alike; all three must
        ' be non-Nothing, or GetHashCode throws.
        Return Me.ProcessName.GetHashCode() Xor Me.ProcessPath.GetHashCode() Xor Me.ProcessHash.GetHashCode()
    End Function
End Class
#End Region
