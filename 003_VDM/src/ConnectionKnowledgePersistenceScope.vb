' Holds a process-wide knowledge-persistence mode and, in session overlay mode, keeps profile
' JSON, retrieval indexes and schema catalogs in shared in-memory dictionaries. UseSessionOverlay
' and UseReadWrite set the mode, wipe every stored entry and reset the version counter, then log
' the new mode once to standard error. The load and save helpers act only in overlay mode:
' otherwise loads return False and saves do nothing. Each save or catalog clear bumps a version
' that GetOverlayStamp folds into a string, so a changed stamp signals changed overlay content.
' One lock guards all state.
Option Strict On
Option Explicit On

''' <summary>Thread-safe persistence routing and in-memory storage for connection knowledge.</summary>
Public NotInheritable Class ConnectionKnowledgePersistenceScope
    ''' <summary>
    ''' Counts overlay writes since the last mode switch; it is shared by all connections, so a save
    ''' for one connection changes every connection's stamp.
    ''' </summary>
    Private Shared _overlayVersion As Long
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared _mode As KnowledgePersistenceMode = KnowledgePersistenceMode.ReadWrite
    Private Shared _overlayIdentifier As String = ""
    Private Shared _lastLoggedScope As String = ""

    ''' <summary>
    ''' Keys are already trimmed and lowercased by NormalizeKey, so the case-insensitive comparer is
    ''' a second layer of the same rule.
    ''' </summary>
    Private Shared ReadOnly ProfileJsonByConnection As New Dictionary(Of String, String)(
        StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly RetrievalIndexByConnection As New Dictionary(Of String, Object)(
        StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys have the form "connection|signature", which lets ClearSchemaCatalog drop one
    ''' connection's entries by prefix.
    ''' </summary>
    Private Shared ReadOnly CatalogByKey As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Mode As KnowledgePersistenceMode
        Get
            SyncLock SyncRoot
                Return _mode
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property OverlayIdentifier As String
        Get
            SyncLock SyncRoot
                Return _overlayIdentifier
            End SyncLock
        End Get
    End Property

    Public Shared Sub UseSessionOverlay(identifier As String)
        Dim overlayId = If(identifier, "").Trim()
        ' A null or blank identifier gets a fresh 32-hex-digit GUID, so every overlay has a
        ' non-empty id.
        If String.IsNullOrWhiteSpace(overlayId) Then overlayId = Guid.NewGuid().ToString("N")

        SyncLock SyncRoot
            _mode = KnowledgePersistenceMode.SessionOverlay
            _overlayIdentifier = overlayId
            _overlayVersion = 0
            ' Clearing on every switch keeps entries from an earlier overlay out of a new one,
            ' even when the identifier is reused.
            ProfileJsonByConnection.Clear()
            RetrievalIndexByConnection.Clear()
            CatalogByKey.Clear()
        End SyncLock

        ' Called after the lock is released; LogCurrentModeOnce takes the lock itself.
        LogCurrentModeOnce()
    End Sub

    Public Shared Sub UseReadWrite()
        SyncLock SyncRoot
            _mode = KnowledgePersistenceMode.ReadWrite
            _overlayIdentifier = ""
            _overlayVersion = 0
            ProfileJsonByConnection.Clear()
            RetrievalIndexByConnection.Clear()
            CatalogByKey.Clear()
        End SyncLock

        LogCurrentModeOnce()
    End Sub

    Friend Shared Sub LogCurrentModeOnce()
        Dim message As String = Nothing
        SyncLock SyncRoot
            ' Example: two UseSessionOverlay("abc") calls give "SessionOverlay|abc" both times, so
            ' only the first logs; switching to "def" logs again.
            Dim currentScope = $"{_mode}|{_overlayIdentifier}"
            If String.Equals(currentScope, _lastLoggedScope, StringComparison.Ordinal) Then Return

            _lastLoggedScope = currentScope
            message =
                If(_mode = KnowledgePersistenceMode.SessionOverlay,
                    $"[knowledge-persistence] mode=SessionOverlay overlay={_overlayIdentifier}",
                    "[knowledge-persistence] mode=ReadWrite")
        End SyncLock
        ' Written outside the lock so console I/O doesn't hold it; the early Return leaves message
        ' unused.
        Console.Error.WriteLine(message)
    End Sub

    Friend Shared Function TryLoadProfileJson(connectionName As String, ByRef json As String) As Boolean
        json = Nothing
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return False
            Return ProfileJsonByConnection.TryGetValue(NormalizeKey(connectionName), json)
        End SyncLock
    End Function

    Friend Shared Sub SaveProfileJson(connectionName As String, json As String)
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return
            ' A null JSON is stored as "", so a later load returns True with an empty string.
            ProfileJsonByConnection(NormalizeKey(connectionName)) = If(json, "")
            _overlayVersion += 1
        End SyncLock
    End Sub

    Friend Shared Function TryLoadRetrievalIndex(connectionName As String,
                                                 ByRef index As KnowledgeRetrievalIndex) As Boolean
        index = Nothing
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return False
            Dim value As Object = Nothing
            If Not RetrievalIndexByConnection.TryGetValue(NormalizeKey(connectionName), value) Then Return False
            ' Values are stored as Object, so the cast guards the type; a saved Nothing index
            ' makes the load return False.
            index = TryCast(value, KnowledgeRetrievalIndex)
            Return index IsNot Nothing
        End SyncLock
    End Function

    Friend Shared Sub SaveRetrievalIndex(connectionName As String, index As KnowledgeRetrievalIndex)
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return
            RetrievalIndexByConnection(NormalizeKey(connectionName)) = index
            _overlayVersion += 1
        End SyncLock
    End Sub

    Friend Shared Function TryLoadSchemaCatalog(connectionName As String,
                                                discoverySql As String,
                                                ByRef catalog As ReportBuilderSchemaCatalog) As Boolean
        catalog = Nothing
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return False
            Dim value As Object = Nothing
            If Not CatalogByKey.TryGetValue(BuildCatalogKey(connectionName, discoverySql), value) Then Return False
            catalog = TryCast(value, ReportBuilderSchemaCatalog)
            Return catalog IsNot Nothing
        End SyncLock
    End Function

    Friend Shared Sub SaveSchemaCatalog(connectionName As String, discoverySql As String,
                                        catalog As ReportBuilderSchemaCatalog)
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return
            CatalogByKey(BuildCatalogKey(connectionName, discoverySql)) = catalog
            _overlayVersion += 1
        End SyncLock
    End Sub

    Friend Shared Sub ClearSchemaCatalog(connectionName As String)
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return
            ' The trailing "|" keeps "sales" from matching "sales2|…" keys; the list copy lets
            ' removal run without changing the collection being enumerated.
            Dim prefix = NormalizeKey(connectionName) & "|"
            For Each key In CatalogByKey.Keys.Where(Function(item) item.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList()
                CatalogByKey.Remove(key)
            Next
            ' The version rises even when no key was removed.
            _overlayVersion += 1
        End SyncLock
    End Sub

    Friend Shared Function GetOverlayStamp(connectionName As String) As String
        SyncLock SyncRoot
            If _mode <> KnowledgePersistenceMode.SessionOverlay Then Return ""
            ' Example: overlay "abc", connection " Sales ", version 3 gives "overlay:abc:sales:3";
            ' in ReadWrite the stamp is "".
            Return $"overlay:{_overlayIdentifier}:{NormalizeKey(connectionName)}:{_overlayVersion}"
        End SyncLock
    End Function

    Private Shared Function BuildCatalogKey(connectionName As String, discoverySql As String) As String
        Return NormalizeKey(connectionName) & "|" & ConnectionKnowledgeStore.NormalizeRequestSignature(discoverySql)
    End Function

    Private Shared Function NormalizeKey(value As String) As String
        ' Null maps to "", so a null connection name shares the key of a blank one.
        Return If(value, "").Trim().ToLowerInvariant()
    End Function
End Class
