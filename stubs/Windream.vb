' Stand-in for the windream document server and its COM libraries (WINDREAMLib, WMOBRWSLib,
' WMOSRCHLib): only the members the service calls. The whole server is one XML store file, named by
' the environment variable WM_STORE and read anew on each lookup; a document's Save writes its
' object type and index values back to that file. The form of the store file and of a search
' profile (.wdf) is described in README.md.

Namespace WINDREAMLib

	Public Enum WMEntity
		WMEntityDocument = 1
		WMEntityAttribute = 2
		WMEntityObjectType = 10
	End Enum

	Public Enum WMCOMEvent
		WMCOMEventWMSessionNeedIndex = 1
	End Enum

	Friend Module Store
		Public Function Load() As XElement
			Return XElement.Load(Environment.GetEnvironmentVariable("WM_STORE"))
		End Function

		''' <summary>Line breaks in values are kept as character references, so they read back as written.</summary>
		Public Sub Save(Root As XElement)
			Using oWriter = Xml.XmlWriter.Create(Environment.GetEnvironmentVariable("WM_STORE"), New Xml.XmlWriterSettings With {.Indent = True, .NewLineHandling = Xml.NewLineHandling.Entitize})
				Root.Save(oWriter)
			End Using
		End Sub

		Public Function Find(Root As XElement, Kind As String, Key As String, Name As String) As XElement
			Return Root.Elements(Kind).FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute(Key)), Name, StringComparison.OrdinalIgnoreCase))
		End Function

		''' <summary>A stored value: text, or an Object array of its item elements for a vector.</summary>
		Public Function ReadValue(Value As XElement) As Object
			If Not Value.HasElements Then Return Value.Value
			Return Value.Elements("item").Select(Function(i) CObj(i.Value)).ToArray()
		End Function

		Public Function WriteValue(Index As String, Value As Object) As XElement
			If TypeOf Value Is CurrencyWrapper Then Value = DirectCast(Value, CurrencyWrapper).WrappedObject
			If TypeOf Value Is Array Then
				Return New XElement("value", New XAttribute("index", Index),
					DirectCast(Value, Array).Cast(Of Object)().Select(Function(i) New XElement("item", Convert.ToString(i, Globalization.CultureInfo.InvariantCulture))))
			End If
			Return New XElement("value", New XAttribute("index", Index), Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
		End Function
	End Module

	''' <summary>A document, object type, index attribute or choice list of the store.</summary>
	Public Class WMObject
		Private ReadOnly _Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Private ReadOnly _Relations As New Dictionary(Of String, WMObjectRelation)(StringComparer.OrdinalIgnoreCase)
		Private _Path As String

		Public Property aName As String
		Public Property aObjectType As WMObject
		''' <summary>True when the store marks the document as locked by another user, and from lock() to unlock().</summary>
		Public ReadOnly Property aLocked As Boolean

		Friend Shared Function Attribute(Root As XElement, Name As String) As WMObject
			Dim oElement = Store.Find(Root, "index", "name", Name)
			If oElement Is Nothing Then Return Nothing
			Dim oObject As New WMObject With {.aName = CStr(oElement.Attribute("name"))}
			oObject._Variables("dwAttrType") = CInt(oElement.Attribute("type"))
			Return oObject
		End Function

		Friend Shared Function ObjectType(Root As XElement, Element As XElement) As WMObject
			Dim oObject As New WMObject With {.aName = CStr(Element.Attribute("name"))}
			Dim oTypeAttributes As New WMObjectRelationClass
			For Each oIndex In Element.Elements("index")
				Dim oChild As New WMObject With {.aName = CStr(oIndex.Attribute("name"))}
				Dim oAttribute As New WMObjectRelationClass
				oAttribute.Items.Add(Attribute(Root, CStr(oIndex.Attribute("name"))))
				oChild._Relations("Attribute") = oAttribute
				oTypeAttributes.Items.Add(oChild)
			Next
			oObject._Relations("TypeAttributes") = oTypeAttributes
			Return oObject
		End Function

		Friend Shared Function ChoiceList(Element As XElement) As WMObject
			Dim oObject As New WMObject With {.aName = CStr(Element.Attribute("name"))}
			oObject._Variables("vItems") = Element.Elements("item").Select(Function(i) CObj(i.Value)).ToArray()
			Return oObject
		End Function

		Friend Shared Function Document(Root As XElement, Element As XElement) As WMObject
			Dim oObject As New WMObject With {._Path = CStr(Element.Attribute("path")), ._aLocked = CStr(Element.Attribute("locked")) = "true"}
			oObject.aName = IO.Path.GetFileName(oObject._Path.Replace("\", "/"))
			Dim oType = Store.Find(Root, "objecttype", "name", CStr(Element.Attribute("objecttype")))
			If oType IsNot Nothing Then oObject.aObjectType = ObjectType(Root, oType)
			For Each oValue In Element.Elements("value")
				oObject._Variables(CStr(oValue.Attribute("index"))) = Store.ReadValue(oValue)
			Next
			Return oObject
		End Function

		Public Function GetVariableValue(Name As String) As Object
			Dim oValue As Object = Nothing
			_Variables.TryGetValue(Name, oValue)
			Return oValue
		End Function

		Public Sub SetVariableValue(Name As String, Value As Object)
			_Variables(Name) = Value
		End Sub

		Public Function GetWMObjectRelationByName(Name As String) As WMObjectRelation
			Return _Relations(Name)
		End Function

		Public Sub lock()
			_aLocked = True
		End Sub

		Public Sub unlock()
			_aLocked = False
		End Sub

		''' <summary>Writes the document's object type and index values to the store file.</summary>
		Public Sub Save()
			Dim oRoot = Store.Load()
			Dim oElement = Store.Find(oRoot, "document", "path", _Path)
			If aObjectType IsNot Nothing Then oElement.SetAttributeValue("objecttype", aObjectType.aName)
			oElement.Elements("value").Remove()
			For Each oPair In _Variables
				oElement.Add(Store.WriteValue(oPair.Key, oPair.Value))
			Next
			Store.Save(oRoot)
		End Sub
	End Class

	Public Class WMObjects
		Implements IEnumerable

		Friend ReadOnly Items As New List(Of WMObject)

		Public ReadOnly Property Count As Integer
			Get
				Return Items.Count
			End Get
		End Property

		''' <summary>0-based; throws past the end.</summary>
		Public ReadOnly Property Item(Index As Integer) As WMObject
			Get
				Return Items(Index)
			End Get
		End Property

		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Items.GetEnumerator()
		End Function
	End Class

	Public Class WMObjectRelation
		Inherits WMObjects
	End Class

	Public Class WMObjectRelationClass
		Inherits WMObjectRelation
	End Class

	<ProgId("Windream.WMSession")>
	Public Class WMSession
		Public Property aLoggedin As Boolean

		Public Sub SwitchEvents(EventType As WMCOMEvent, Switch As Boolean)
		End Sub

		Public Function GetWMObjectTypes(Entity As WMEntity) As WMObjects
			Dim oRoot = Store.Load()
			Dim oTypes As New WMObjects
			For Each oType In oRoot.Elements("objecttype")
				oTypes.Items.Add(WMObject.ObjectType(oRoot, oType))
			Next
			Return oTypes
		End Function

		''' <summary>An object type, an index attribute or (entity 6) a choice list; Nothing when unknown.</summary>
		Public Function GetWMObjectByName(Entity As WMEntity, Name As String) As WMObject
			Dim oRoot = Store.Load()
			Select Case Entity
				Case WMEntity.WMEntityAttribute
					Return WMObject.Attribute(oRoot, Name)
				Case WMEntity.WMEntityObjectType
					Dim oType = Store.Find(oRoot, "objecttype", "name", Name)
					Return If(oType Is Nothing, Nothing, WMObject.ObjectType(oRoot, oType))
				Case 6
					Dim oList = Store.Find(oRoot, "choicelist", "name", Name)
					Return If(oList Is Nothing, Nothing, WMObject.ChoiceList(oList))
			End Select
			Return Nothing
		End Function

		''' <summary>The document at Path (case ignored); Nothing when there is none.</summary>
		Public Function GetWMObjectByPath(Entity As WMEntity, Path As String) As WMObject
			Dim oRoot = Store.Load()
			Dim oDocument = Store.Find(oRoot, "document", "path", Path)
			Return If(oDocument Is Nothing, Nothing, WMObject.Document(oRoot, oDocument))
		End Function
	End Class

	<ProgId("Windream.WMConnect")>
	Public Class WMConnect
		Public Property ModuleID As Integer
		Public Property MinReqVersion As String
		Public Property UserName As String = Environment.UserName

		Public Sub LoginSession(Session As Object)
			Session.aLoggedin = True
		End Sub
	End Class

End Namespace

Namespace WMOBRWSLib

	Public Class ServerBrowser
		Public Function GetCurrentServer() As String
			Return CStr(WINDREAMLib.Store.Load().Attribute("server"))
		End Function
	End Class

End Namespace

Namespace WMOSRCHLib

	''' <summary>Reads a search profile: lines "ProgID=...", then "ObjectType=name" and "index=value" conditions.</summary>
	Public Class WMOSearchController
		Friend Conditions As New List(Of KeyValuePair(Of String, String))
		Public Property SearchProfileTargetProgID As String
		Public Property SearchProfileExSettings As Integer

		Public Sub CheckSearchProfile(FilePath As String)
			Conditions.Clear()
			For Each oLine In IO.File.ReadAllLines(FilePath).Where(Function(l) l.Contains("="))
				Dim oKey = oLine.Substring(0, oLine.IndexOf("=")).Trim()
				Dim oValue = oLine.Substring(oLine.IndexOf("=") + 1).Trim()
				If oKey.Equals("ProgID", StringComparison.OrdinalIgnoreCase) Then
					SearchProfileTargetProgID = oValue
				Else
					Conditions.Add(New KeyValuePair(Of String, String)(oKey, oValue))
				End If
			Next
		End Sub
	End Class

	''' <summary>A loaded search; Execute returns the documents that meet all its conditions.</summary>
	Public MustInherit Class WMSearch
		Private ReadOnly _Profile As New WMOSearchController
		Public Property WMSession As Object
		Public Property SearchProfilePath As String

		Public Sub ClearSearch()
			_Profile.Conditions.Clear()
		End Sub

		Public Sub LoadSearchProfile(Name As String)
			_Profile.CheckSearchProfile(IO.Path.Combine(SearchProfilePath, Name))
		End Sub

		Public Function GetSearch() As WMSearch
			Return Me
		End Function

		Public Function Execute() As WINDREAMLib.WMObjects
			Dim oRoot = WINDREAMLib.Store.Load()
			Dim oResult As New WINDREAMLib.WMObjects
			For Each oElement In oRoot.Elements("document")
				Dim oDocument = WINDREAMLib.WMObject.Document(oRoot, oElement)
				If _Profile.Conditions.All(Function(c) Matches(oDocument, c.Key, c.Value)) Then oResult.Items.Add(oDocument)
			Next
			Return oResult
		End Function

		Private Shared Function Matches(Document As WINDREAMLib.WMObject, Key As String, Value As String) As Boolean
			If Key.Equals("ObjectType", StringComparison.OrdinalIgnoreCase) Then
				Return Document.aObjectType IsNot Nothing AndAlso Document.aObjectType.aName.Equals(Value, StringComparison.OrdinalIgnoreCase)
			End If
			Dim oValue = Document.GetVariableValue(Key)
			Dim oValues = If(TypeOf oValue Is Array, DirectCast(oValue, Array).Cast(Of Object)(), {oValue})
			Return oValues.Any(Function(v) String.Equals(Convert.ToString(v), Value, StringComparison.OrdinalIgnoreCase))
		End Function
	End Class

	<ProgId("WMOSrch.WMQuickSearch")>
	Public Class WMQuickSearch
		Inherits WMSearch
	End Class

	<ProgId("WMOSrch.WMIndexSearch")>
	Public Class WMIndexSearch
		Inherits WMSearch
	End Class

	<ProgId("WMOSrch.WMObjectTypeSearch")>
	Public Class WMObjectTypeSearch
		Inherits WMSearch
	End Class

End Namespace
