''' <summary>The windream calls of clsWindream_allgemein and clsWindream_Index.</summary>
Public Class WindreamTests
	''' <summary>
	''' xUnit builds a new instance for every fact, so Reset runs before each test. The German
	''' culture makes "12,5" read as 12.5 and "24.12.2026" read as a date in the indexing tests
	''' below.
	''' </summary>
	Public Sub New()
		Reset()
		Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
	End Sub

	Private Shared Function Document(DocumentPath As String) As WINDREAMLib.WMObject
		Return clsWindream_allgemein.oWMSession.GetWMObjectByPath(WINDREAMLib.WMEntity.WMEntityDocument, DocumentPath)
	End Function

	<Fact>
	Public Sub GeneralCalls_AnswerFromTheServer()
		Dim oWindream As New clsWindream_allgemein(NewLog())
		Assert.True(oWindream.Init())
		' Init must hand back the very session instance the test exposes, not a copy.
		Assert.Same(CURRENToWMSession, clsWindream_allgemein.oWMSession)

		' The object list counts three entries while the string list holds two names, so the two
		' calls do not map one to one.
		Assert.Equal(3, oWindream.GetObjecttypesAsObjects().Count)
		Assert.Equal({"Rechnung", "Vertrag"}, oWindream.GetObjecttypesAsStrings())
		Assert.Equal({"Status", "Bemerkung", "Protokoll"}, oWindream.GetIndicesByObjecttype("Rechnung"))
		' An unknown object type yields Nothing, not an empty array.
		Assert.Null(oWindream.GetIndicesByObjecttype("Unbekannt"))
		Assert.Equal("Vertrag", oWindream.GetObjecttypeByName("Vertrag").aName)
		Assert.True(oWindream.ExistIndexInObjekttyp("Vertrag", "Datum"))
		Assert.False(oWindream.ExistIndexInObjekttyp("Vertrag", "Status"))
		Assert.Equal(4099, oWindream.GetTypeOfIndexAsIntByName("Werte"))
		Assert.Equal(New Object() {"offen", "Freigegeben"}, oWindream.GetValuesfromAuswahlliste("Status"))
		Assert.Null(oWindream.GetValuesfromAuswahlliste("Farben"))
		' The path differs in case from the stored "R1.pdf" and still exists, so the lookup
		' ignores case. R9 does not exist.
		Assert.True(oWindream.WDObject_exists("W:\rechnungen\R1.PDF"))
		Assert.False(oWindream.WDObject_exists("W:\Rechnungen\R9.pdf"))

		File.WriteAllLines(Path.Combine(Root, "Offen.wdf"), {"ProgID=WMOSrch.WMIndexSearch", "Status=offen"})
		File.WriteAllLines(Path.Combine(Root, "Typ.wdf"), {"ProgID=WMOSrch.WMObjectTypeSearch", "ObjectType=Rechnung"})
		File.WriteAllLines(Path.Combine(Root, "Falsch.wdf"), {"ProgID=WMOSrch.Unbekannt"})
		Dim oFound As WINDREAMLib.WMObjects = oWindream.GetSearchDocuments(Root & "\Offen.wdf")
		Assert.Equal("R1.pdf", oFound.Item(0).aName)
		Assert.Equal(1, oFound.Count)
		Assert.Equal(2, oWindream.GetSearchDocuments(Root & "\Typ.wdf").Count)
		Assert.Null(oWindream.GetSearchDocuments(Root & "\Falsch.wdf"))
	End Sub

	<Fact>
	Public Sub RunIndexing_ConvertsByIndexTypeAndSavesTheDocument()
		Dim oIndex As New clsWindream_Index(NewLog())
		Dim oDocument = Document("\Vertraege\V1.pdf")
		Dim oLong As New String("x"c, 600)

		Assert.True(oIndex.RunIndexing(oDocument, {"Status", "Anzahl", "Betrag", "Geprueft", "Datum", "Bemerkung"}, {"erledigt", "1 234", "12,5", "True", "24.12.2026", oLong}, "Rechnung"))

		Assert.Equal(1234, oDocument.GetVariableValue("Anzahl"))
		Assert.Equal(12.5, oDocument.GetVariableValue("Betrag"))
		Assert.Equal(True, oDocument.GetVariableValue("Geprueft"))
		Assert.Equal(New Date(2026, 12, 24), oDocument.GetVariableValue("Datum"))
		Assert.Equal("erledigt", oIndex.GetValueforIndex("\Vertraege\V1.pdf", "Status"))
		Assert.Equal(511, oIndex.GetValueforIndex("\Vertraege\V1.pdf", "Bemerkung").Length)
		Assert.Equal("Rechnung", Document("\Vertraege\V1.pdf").aObjectType.aName)
		' The _WMFile variant returns the boolean as the string "True".
		Assert.Equal("True", oIndex.GetValueforIndex_WMFile(oDocument, "Geprueft"))
		Assert.Null(oIndex.GetValueforIndex("\Vertraege\V1.pdf", "Unbekannt"))
		' One value that cannot be converted for an integer index makes the whole call return
		' False.
		Assert.False(oIndex.RunIndexing(oDocument, {"Anzahl"}, {"zwölf"}, "Rechnung"))
	End Sub

	<Fact>
	Public Sub VectorIndexes_AreWrittenAndMerged()
		Dim oIndex As New clsWindream_Index(NewLog())
		Dim oDocument = Document("\Vertraege\V1.pdf")

		Assert.True(oIndex.GetCheckIsVector("Nummern"))
		Assert.False(oIndex.GetCheckIsVector("Status"))
		Assert.Equal("Vektor Float", oIndex.GetIndex_Type("Werte"))
		Assert.Equal("Integer", oIndex.GetIndex_Type("Anzahl"))
		Assert.Null(oIndex.GetIndex_Type("Unbekannt"))

		' Each value becomes one vector element, and "2 0" is read as 20.
		Assert.True(oIndex.RunIndexing_Vektor(oDocument, {"Nummern"}, {"1", "2 0"}))
		Assert.Equal(New Object() {1, 20}, oDocument.GetVariableValue("Nummern"))
		Assert.True(oIndex.RunIndexing_Vektor(oDocument, {"Werte"}, {"12.5"}))
		Assert.Equal(New Object() {12.5}, oDocument.GetVariableValue("Werte"))
		Assert.False(oIndex.RunIndexing_Vektor(oDocument, {"Nummern"}, {"1", "eins"}))
		Assert.Equal({"1", "20"}, StoreValue("\Vertraege\V1.pdf", "Nummern").Elements("item").Select(Function(i) i.Value))

		Assert.Equal(New Object() {"A", "B"}, oIndex.GetVektorArray(oDocument, "Protokoll", New Object() {"A", "B"}, True))
		Assert.Equal(New Object() {"A", "A", "B"}, oIndex.GetVektorArray(oDocument, "Protokoll", New Object() {"A", "B"}, False))
		Assert.Equal(New Object() {"X", "Y"}, oIndex.GetVektorArray(oDocument, "Schlagworte", New Object() {"X", "Y", "X"}, True))
		' A non-vector index gives Nothing.
		Assert.Null(oIndex.GetVektorArray(oDocument, "Status", New Object() {"A"}, True))

		' RunIndexing also accepts a vector index. The store then holds exactly A, C.
		Assert.True(oIndex.RunIndexing(oDocument, {"Protokoll"}, {"A", "C"}, "Vertrag"))
		Assert.Equal({"A", "C"}, StoreValue("\Vertraege\V1.pdf", "Protokoll").Elements("item").Select(Function(i) i.Value))
	End Sub

	<Fact>
	Public Sub LockedDocument_IsLeftForALaterPass()
		Dim oIndex As New clsWindream_Index(NewLog())
		Dim oDocument = Document("\Rechnungen\R2.pdf")

		' R2 cannot be written. Both methods return False and no value reaches the store.
		Assert.False(oIndex.RunIndexing(oDocument, {"Status"}, {"erledigt"}, "Rechnung"))
		Assert.False(oIndex.RunIndexing_Vektor(oDocument, {"Nummern"}, {"1"}))
		Assert.Null(StoreValue("\Rechnungen\R2.pdf", "Status"))
	End Sub

	<Fact>
	Public Sub IndexingThatWritesNothing_ReleasesItsLock()
		Dim oIndex As New clsWindream_Index(NewLog())
		Dim oDocument = Document("\Vertraege\V1.pdf")

		' The return values are ignored here. Only the released lock is checked.
		oIndex.RunIndexing_Vektor(oDocument, {"Nummern"}, {""})
		oIndex.RunIndexing(oDocument, {"Status"}, {""}, "Rechnung")
		Assert.False(oDocument.aLocked)

		' Moving the store entry from V1 to V2 makes the save of V1 fail. The lock must still be
		' released after that failed write.
		XElement.Parse(StoreXml.Replace("\Vertraege\V1.pdf", "\Vertraege\V2.pdf")).Save(StoreFile)
		Assert.False(oIndex.RunIndexing(oDocument, {"Status"}, {"erledigt"}, "Rechnung"))
		Assert.False(oDocument.aLocked)
	End Sub
End Class
