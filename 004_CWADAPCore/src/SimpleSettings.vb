Imports System.Xml.Linq

Namespace Global.SimpleSettings

    Public Class SimpleNode
        Public ReadOnly Name As String
        Public ReadOnly Value As String

        Public Sub New(pName As String, pValue As String)
            Name = pName
            Value = pValue
        End Sub
    End Class

    ''' <summary>
    ''' Named string values kept in one XML file; every change is saved at once.
    ''' </summary>
    Public Class SimpleSettings
        Private ReadOnly mPath As String
        ''' <summary>
        ''' Every access goes through SyncLock on this dictionary, so threads can share one store.
        ''' </summary>
        Private ReadOnly mValues As New Dictionary(Of String, String)

        Public Event SettingsChanged()

        Public Sub New(pPath As String)
            mPath = pPath
            If File.Exists(mPath) Then
                ' Each Setting element gives one entry and a repeated name keeps its last value; a
                ' missing file leaves the store empty until the first save creates it.
                For Each e As XElement In XDocument.Load(mPath).Root.Elements("Setting")
                    mValues(e.@name) = e.@value
                Next
            End If
        End Sub

        ''' <summary>The value, or "" for a name the store doesn't hold.</summary>
        Public Function GetValue(pName As String) As String
            SyncLock mValues
                Return If(mValues.ContainsKey(pName), mValues(pName), "")
            End SyncLock
        End Function

        Public Sub SetValue(pName As String, pValue As String)
            SyncLock mValues
                ' An unchanged value neither rewrites the file nor raises SettingsChanged.
                If mValues.ContainsKey(pName) AndAlso mValues(pName) = pValue Then Return
                mValues(pName) = pValue
                Save()
            End SyncLock
            ' Raised after the lock is released, so handlers run without blocking other callers of
            ' the store.
            RaiseEvent SettingsChanged()
        End Sub

        ''' <summary>Adds the names the store lacks; the values it has stay.</summary>
        Public Sub SetDefaultValues(pDefaults As List(Of SimpleNode))
            SyncLock mValues
                For Each n As SimpleNode In pDefaults
                    If Not mValues.ContainsKey(n.Name) Then mValues(n.Name) = n.Value
                Next
                ' Saves even when no name was added, and raises no SettingsChanged.
                Save()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Rewrites the whole file from the dictionary; both callers hold the lock, so the file
        ''' matches the dictionary as it stood then.
        ''' </summary>
        Private Sub Save()
            Dim root As New XElement("Settings")
            For Each kv As KeyValuePair(Of String, String) In mValues
                root.Add(New XElement("Setting", New XAttribute("name", kv.Key), New XAttribute("value", kv.Value)))
            Next
            root.Save(mPath)
        End Sub
    End Class

    ''' <summary>One settings store per name, kept in &lt;name&gt;.xml in the program's folder.</summary>
    Public Class SettingsManager
        Public Shared ReadOnly Instance As New SettingsManager
        Private ReadOnly mStores As New Dictionary(Of String, SimpleSettings)

        Public Function GetSettings(pName As String) As SimpleSettings
            SyncLock mStores
                ' Checking and creating under one lock makes every caller of a name, e.g. "Data"
                ' with Data.xml, share one store and its event.
                If Not mStores.ContainsKey(pName) Then
                    mStores(pName) = New SimpleSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pName & ".xml"))
                End If
                Return mStores(pName)
            End SyncLock
        End Function
    End Class

    ''' <summary>Timestamped entries appended to Log.txt in the program's folder.</summary>
    Public Class SimpleLog
        Public Shared ReadOnly Instance As New SimpleLog

        Public Function LogPath() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log.txt")
        End Function

        Public Sub LogEvent(pMessage As String, Optional pDetails As String = "")
            ' The lock keeps appends from overlapping; each entry is the time, a tab, the message
            ' and, when details are given, a tab and the details.
            SyncLock Me
                File.AppendAllText(LogPath(), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pMessage & If(pDetails = "", "", vbTab & pDetails) & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
