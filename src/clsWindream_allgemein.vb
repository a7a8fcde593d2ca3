' Wraps a windream server connection for the rest of the program: opening a logged-in session,
' reading document types and their indices, looking up choice-list values and document paths, and
' running saved search profiles. The constructor calls Init, which either reuses a cached session
' younger than two hours or creates and logs in a new one. Init then caches the document types in
' a shared field that the type-listing methods read. The session, connection, browser and search
' controller are all Shared, so every instance works against the same connection. On any failure
' the lookup methods log and return Nothing, False, 0 or an empty string rather than throwing.
Imports System.IO
Imports SelviRex.Modules.Logging

Public Class clsWindream_allgemein

    Private Const DEBUG = 0, AUS = 0, WINDREAM As Integer = 1, VARIABLEN = 2
    ''' <summary>
    ''' Shared across all instances, so a later Init call replaces the session that every other
    ''' instance is using.
    ''' </summary>
    Public Shared oConnect, oWMSession As Object
    Public Shared oDokumentTypen As WINDREAMLib.WMObjects

    Private Shared Logger As Logger

    Public Shared oBrowser As New WMOBRWSLib.ServerBrowser
    Private Shared oController As New WMOSRCHLib.WMOSearchController

    ''' <summary>
    ''' If Init fails, the whole process is killed, so no caller ever holds an instance without a
    ''' working session.
    ''' </summary>
    Sub New(LogConf As LogConfig)
        Logger = LogConf.GetLogger

        If Not Init() Then
            Logger.Warn("Es trat ein Fehler bei der Initialisierung der Klasse windream auf. Bitte prüfen Sie ob der windream-Server aktiv ist und alle Dienste gestartet sind")
            Process.GetCurrentProcess.Kill()
        End If
    End Sub

    Function Init() As Boolean
        Try
            Try
                Dim IntHours As Integer
                Dim strDirectServer As String
                ' Hours since the cached session was created. For example, a session created three
                ' hours ago gives 3 and forces a fresh session below.
                IntHours = DateDiff(DateInterval.Hour, CURRENToWMSession_Created, Now())
                ' A fresh session is built when none is cached or the cached one is at least two
                ' hours old. Otherwise the cached one is reused, and the method returns at once
                ' without checking the login state again.
                If (IsNothing(CURRENToWMSession) Or IntHours >= 2) Then
                    strDirectServer = GetCurrentServer()
                    oWMSession = CreateObject("Windream.WMSession", strDirectServer)

                    oConnect = CreateObject("Windream.WMConnect", "")
                    CURRENToWMConnect = oConnect
                Else
                    Logger.Debug("WMSession already created!")
                    oWMSession = CURRENToWMSession
                    Return True
                End If
            Catch ex As Exception
                ' Errors while creating the COM objects end Init here without being logged.
                Return False
            End Try
            ' Login only runs when the session is not already logged in. The session is cached
            ' below in either case.
            If Not IsLoggedIn() Then
                oConnect.ModuleID = 0
                oConnect.MinReqVersion = "3"

                oConnect.LoginSession(oWMSession)
                Logger.Debug("windream-Server: '" & GetCurrentServer() & "'")
                Logger.Debug("windream-UserName: '" & oConnect.UserName & "'")
                ' LoginSession does not report failure itself, so the session's aLoggedin flag is
                ' checked afterwards.
                If oWMSession.aLoggedin = False Then
                    Logger.Warn("Es konnte keine Verbindung mit dem windream-Server hergestellt werden")
                    Return False
                End If


                Try
                    ' Turns off the session's NeedIndex event before the document types are read
                    ' into the shared oDokumentTypen.
                    oWMSession.SwitchEvents(WINDREAMLib.WMCOMEvent.WMCOMEventWMSessionNeedIndex, False)
                    oDokumentTypen = oWMSession.GetWMObjectTypes(WINDREAMLib.WMEntity.WMEntityDocument)

                Catch ex As Exception
                    Logger.Error(ex)
                    Return False
                End Try
            End If


            ' Stores the session and the current time. The next Init uses these to decide whether
            ' to reuse the session.
            CURRENToWMSession = oWMSession
            CURRENToWMSession_Created = Now()
            Logger.Debug("Alles OK - Erfolgreich angemeldet und Session aufgebaut")
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gibt alle gefundenen Objekttpyen als Obejct zurück
    ''' </summary>
    ''' <returns>WMOBjects</returns>
    ''' <remarks></remarks>
    Function GetObjecttypesAsObjects() As WINDREAMLib.WMObjects
        Try
            ' Returns the list cached by the last successful login in Init. It stays Nothing if no
            ' login in this process has reached that step.
            Return oDokumentTypen
        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gibt alle gefundenen Objekttypen als Array von String zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetObjecttypesAsStrings() As String()
        ' Grown one slot at a time, so it stays Nothing when no non-Annotation type exists.
        Dim strArr As String()
        Try
            Dim intI As Integer, strAnnontation As String
            intI = 0
            For count_ObjTyp = 0 To oDokumentTypen.Count - 1
                strAnnontation = oDokumentTypen.Item(count_ObjTyp).aName

                ' Drops the type named exactly "Annotation". For example, the types Rechnung,
                ' Annotation, Vertrag give {"Rechnung", "Vertrag"}.
                If strAnnontation.ToString <> "Annotation" Then
                    ReDim Preserve strArr(intI)
                    strArr(intI) = strAnnontation.ToString()
                    intI += 1
                End If
            Next
            Return strArr
        Catch ex As Exception
            ' If reading a type fails partway, the names collected so far are returned and nothing
            ' is logged.
            Return strArr
        End Try
    End Function

    ''' <summary>
    ''' Gibt alle gefundenen Indizes als Array von String zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetIndicesByObjecttype(name As String) As String()
        Try
            ' Resolves the type by name on the server. The result is then walked through its
            ' TypeAttributes relation, and each child's Attribute relation supplies the index
            ' name, taken from its first item.
            Dim ObjektTyp As WINDREAMLib.WMObject = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityObjectType, name)
            Dim strArr As String()
            '#--> Get all relations of a certain type.
            Dim aWMObjectRelation As WINDREAMLib.WMObjectRelation = ObjektTyp.GetWMObjectRelationByName("TypeAttributes")

            '#--> Get the number of children.
            ReDim strArr(aWMObjectRelation.Count - 1)

            '#--> Enumerate through all children.
            For i As Integer = 0 To aWMObjectRelation.Count - 1
                Dim aWMObject As WINDREAMLib.WMObject = aWMObjectRelation.Item(i)

                '#--> Get the attribute of the child.
                Dim aWMObjectRelationClass As WINDREAMLib.WMObjectRelationClass = DirectCast(aWMObject.GetWMObjectRelationByName("Attribute"), WINDREAMLib.WMObjectRelationClass)

                '#--> Get the document class.
                Dim aWMDocumentClass As WINDREAMLib.WMObject = aWMObjectRelationClass.Item(0)
                strArr(i) = aWMDocumentClass.aName
            Next
            Return strArr
        Catch ex As Exception
            Logger.Error(ex)
            ' Any failure, such as an unknown type name, is logged and yields Nothing rather than
            ' an empty array.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' liefert typen
    ''' </summary>
    ''' <param name="objekttypName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetObjecttypeByName(objekttypName As String) As WINDREAMLib.WMObject
        Try
            Dim tmpODokumentTypen As WINDREAMLib.WMObjects
            ' Reads the types fresh from the server instead of using the list cached by Init, so
            ' types added since login are also found.
            tmpODokumentTypen = oWMSession.GetWMObjectTypes(WINDREAMLib.WMEntity.WMEntityDocument)
            For Each oDokument As WINDREAMLib.WMObject In tmpODokumentTypen

                If oDokument.aName = objekttypName Then
                    Return oDokument
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gibt zurück, ob ein Index in einem bestehenden Objekttyp vorhanden ist
    ''' </summary>
    ''' <param name="objekttyp">String</param>
    ''' <param name="indexname">String</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function ExistIndexInObjekttyp(objekttyp As String, indexname As String) As Boolean
        Try
            Dim arrString As String() = GetIndicesByObjecttype(objekttyp)
            If arrString Is Nothing Then
                ' In a Boolean function, Nothing becomes False, so a failed index lookup reads the
                ' same as "index not present".
                Return Nothing
            Else
                ' Linear scan with exact string equality. If no entry matches, the function falls
                ' through and returns the default False.
                For Each idx As String In arrString
                    If idx = indexname Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function
    Function IsLoggedIn() As Boolean
        Try
            ' Any exception, including a session that was never created, is logged and reported as
            ' not logged in.
            Return (oWMSession.aLoggedin)
        Catch ex As Exception
            Logger.Error(ex)
        End Try
        Return False
    End Function


    Function GetCurrentServer() As String
        Try
            '#--> Get the current server.
            Logger.Debug(oBrowser.GetCurrentServer.ToString())
            ' The browser is queried a second time here after the logging call above. On failure
            ' the empty string is returned.
            Return (oBrowser.GetCurrentServer)
        Catch ex As Exception
            Logger.Error(ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Liefert die WM-Indexart als Integerwert über den gegebenen Index zurück
    ''' </summary>
    ''' <param name="indexname">String</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Function GetTypeOfIndexAsIntByName(indexname As String) As Integer
        Try
            Dim oIndex As Object
            oIndex = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityAttribute, indexname)
            ' The index type comes from the attribute's "dwAttrType" variable. Since Integer
            ' cannot be Nothing, a failed lookup returns 0.
            Return oIndex.getVariableValue("dwAttrType")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Liefert die Einträge einer Auswahlliste als Array von Object zurück
    ''' </summary>
    ''' <param name="indexname">String</param>
    ''' <returns>Object</returns>
    ''' <remarks></remarks>
    Function GetValuesfromAuswahlliste(indexname As String) As Object
        Try
            Dim oIndex As Object
            ' The index is looked up with the entity value 6. A missing object is caught by the
            ' Err and TypeName check below and logged as a warning.
            oIndex = oWMSession.GetWMObjectByName(CType(6, WINDREAMLib.WMEntity), indexname)
            If Err.Number = 0 And TypeName(oIndex) <> "Nothing" Then
                Dim oVariable As Object = oIndex
                ' The choice-list entries come from the "vItems" variable.
                oVariable = oIndex.GetVariableValue("vItems")
                ' Two passes over the entries: the first counts them to size the array, and the
                ' second copies them. Both passes use the same condition, so the count matches the
                ' number of copies.
                Dim i As Integer = 0
                For Each oKV As Object In oVariable
                    If oIndex.aName IsNot Nothing Then
                        i += 1
                    End If
                Next
                Dim arrStr(i - 1) As Object
                i = 0
                For Each oKV As Object In oVariable
                    If oIndex.aName IsNot Nothing Then
                        arrStr(i) = oKV
                        i += 1
                    End If
                Next
                Return arrStr
            Else
                Logger.Warn("Auswahlliste: " & indexname & " nicht gefunden.")
                Return Nothing
            End If
        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    Function WDObject_exists(wdobj_location As String)
        Try
            ' Drops the first two characters before the lookup. For example, "W:\Akten\a.pdf" is
            ' looked up as "\Akten\a.pdf".
            Dim wmObj As WINDREAMLib.WMObject = oWMSession.GetWMObjectByPath(WINDREAMLib.WMEntity.WMEntityDocument, wdobj_location.Substring(2))
            If wmObj Is Nothing Then
                Return False
            End If
            Logger.Debug("WDObject exists")
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    Function GetSearchDocuments(wdfLocation As String)
        Try
            ' Splits the profile path at the last backslash. For example, "C:\Suchen\profil.wdf"
            ' gives wdfName "profil.wdf" and wdfOriginal "C:\Suchen\", with the trailing backslash
            ' kept.
            Dim wdfName As String = wdfLocation.Substring(wdfLocation.LastIndexOf("\") + 1)
            Dim wdfOriginal As String = wdfLocation.Substring(0, wdfLocation.Length - wdfName.Length)

            Dim objs As Object
            Logger.Info("WMSearch: " & wdfLocation.ToLower())
            If IO.File.Exists(wdfLocation.ToLower()) Then
                Logger.Debug("Search exists")
            End If
            ' Checking the profile fills the controller's SearchProfileTargetProgID and
            ' SearchProfileExSettings, which are read next. The call must therefore come before
            ' those reads.
            oController.CheckSearchProfile(wdfLocation.ToLower())

            Logger.Debug("oController erzeugt")
            Dim prgType As String = oController.SearchProfileTargetProgID
            Dim intEx As Object = oController.SearchProfileExSettings
            ' An ExSettings value of 0 is replaced by 7.
            If intEx = 0 Then intEx = 7
            Dim oSearch As Object
            ' All three search objects are created up front, but only the one matching the
            ' profile's ProgID is used.
            Dim oQSearch As WMOSRCHLib.WMQuickSearch = CreateObject("WMOSrch.WMQuickSearch", "")
            Dim oISearch As WMOSRCHLib.WMIndexSearch = CreateObject("WMOSrch.WMIndexSearch", "")
            Dim oTSearch As WMOSRCHLib.WMObjectTypeSearch = CreateObject("WMOSrch.WMObjectTypeSearch", "")
            Logger.Debug("WD Objekte in GetSearchDocuments erzeugt")

            Logger.Debug(prgType.ToString.ToUpper())
            Select Case prgType.ToString.ToUpper
                Case "WMOSRCH.WMQUICKSEARCH"
                    ' Each branch gives its search a new session on the current server and logs it
                    ' in through the shared oConnect. The search does not use the cached
                    ' oWMSession.
                    oQSearch.WMSession = CreateObject("Windream.WMSession", GetCurrentServer())
                    oConnect.LoginSession(oQSearch.WMSession)
                    oQSearch.ClearSearch()
                    oQSearch.SearchProfilePath = wdfOriginal
                    oQSearch.LoadSearchProfile(wdfName)
                    oSearch = oQSearch.GetSearch()
                Case "WMOSRCH.WMINDEXSEARCH"
                    oISearch.WMSession = CreateObject("Windream.WMSession", GetCurrentServer())
                    Logger.Debug("Session created...")
                    oConnect.LoginSession(oISearch.WMSession)
                    Logger.Debug("LoginSession...")
                    oISearch.SearchProfilePath = wdfOriginal
                    Logger.Debug("SearchPath...")
                    oISearch.LoadSearchProfile(wdfName)
                    Logger.Debug("LoadSearchProfile...")
                    oSearch = oISearch.GetSearch()
                    Logger.Debug("GetSearch...")
                Case "WMOSRCH.WMOBJECTTYPESEARCH"
                    oTSearch.WMSession = CreateObject("Windream.WMSession", GetCurrentServer())
                    oConnect.LoginSession(oTSearch.WMSession)
                    oTSearch.ClearSearch()
                    oTSearch.SearchProfilePath = wdfOriginal
                    oTSearch.LoadSearchProfile(wdfName)
                    oSearch = oTSearch.GetSearch()
                Case Else
                    Logger.Warn("KEIN GÜLTIGER WINDREAM-SUCHTYP")
                    ' A profile whose target ProgID matches none of the three search types yields
                    ' Nothing.
                    Return Nothing
            End Select
            objs = oSearch.Execute
            Logger.Debug("WD Objekte werden zurückgegeben")
            ' The returned collection comes from executing the loaded search. Any failure along
            ' the way is logged and yields Nothing.
            Return oSearch.execute

        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try

    End Function

End Class
