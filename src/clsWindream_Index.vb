' Reads and writes index values of WINDREAMLib document objects, converting caller-supplied text
' or objects into the type each index declares. Every write path first looks up the index
' definition through oWMSession and reads its dwAttrType code. It then picks a conversion from the
' constants below; GetIndex_Type and GetCheckIsVector use the same code only to label or classify
' an index. RunIndexing and RunIndexing_Vektor follow a fixed order on the document: check
' aLocked, lock, set values, Save, unlock, and on an exception they still Save and unlock before
' returning False. GetVektorArray builds the merged value array for a vector index from its stored
' entries plus new ones, and the GetValueforIndex pair read one value back as text.
Option Explicit On
Option Infer On

Imports SelviRex.Modules.Logging

''' <summary>
''' Adds index reading and writing on top of clsWindream_allgemein, whose constructor receives the
''' same LogConfig that this class takes its logger from.
''' </summary>
Public Class clsWindream_Index
    Inherits clsWindream_allgemein

    ''' <summary>
    ''' Protected codes for the session lookups: WMEntityObjectType is passed to GetWMObjectByName
    ''' when RunIndexing swaps the object type, and WMEntityDocument to GetWMObjectByPath in
    ''' GetValueforIndex.
    ''' </summary>
    Protected Const WMObjectEditModeObject As Integer = &H1F
    Protected Const WMObjectStreamOpenModeReadWrite As Integer = &H2
    Protected Const WMEntityObjectType As Integer = &HA
    Protected Const WMEntityDocument As Integer = &H1

    ''' <summary>
    ''' Base value-type codes as returned by an attribute's dwAttrType. Every Select Case below
    ''' compares the whole code against these, so a code that also carries a flag bit matches only a
    ''' case that adds that flag explicitly.
    ''' </summary>
    Private Const WMObjectVariableValueTypeUndefined As Integer = &H0

    Private Const WMObjectVariableValueTypeString As Integer = &H1

    Private Const WMObjectVariableValueTypeInteger As Integer = &H2

    Private Const WMObjectVariableValueTypeFloat As Integer = &H3

    Private Const WMObjectVariableValueTypeBoolean As Integer = &H4

    Private Const WMObjectVariableValueTypeDate As Integer = &H5

    Private Const WMObjectVariableValueTypeFixedPoint As Integer = &H6

    Private Const WMObjectVariableValueTypeTimeStamp As Integer = &H7

    Private Const WMObjectVariableValueTypeCurrency As Integer = &H8

    Private Const WMObjectVariableValueTypeTime As Integer = &H9

    Private Const WMObjectVariableValueTypeVariant As Integer = &HA

    ''' <summary>
    ''' The low 12 bits hold the base type and the bits above hold flags such as Vector, Fulltext
    ''' and DefaultValue; for example 4099 And &amp;HFFF gives 3, the Float code, and 4099 And the
    ''' flag mask gives &amp;H1000.
    ''' </summary>
    Private Const WMObjectVariableValueTypeMask As Integer = &HFFF

    Private Const WMObjectVariableValueFlagMask As Integer = &HFFFFF000

    ''' <summary>
    ''' The Vector flag is &amp;H1000 = 4096, one bit above the type mask, so the vector cases below
    ''' are written as Vector plus a base code, e.g. Vector + WMObjectVariableValueTypeFloat = 4096
    ''' + 3.
    ''' </summary>
    Private Const WMObjectVariableValueTypeVector As Integer = &H1000

    ''' <summary>
    ''' Fulltext is &amp;H2000 = 8192; GetIndex_Type, RunIndexing and GetCheckIsVector match it only
    ''' as the whole code, with no base type added.
    ''' </summary>
    Private Const WMObjectVariableValueTypeFulltext As Integer = &H2000

    ''' <summary>
    ''' DefaultValue is &amp;H4000 = 16384. No listed case includes this bit, so a code carrying it
    ''' matches none of the listed cases in any Select below.
    ''' </summary>
    Private Const WMObjectVariableValueTypeDefaultValue As Integer = &H4000

    Dim oController As WMOSRCHLib.WMOSearchController = New WMOSRCHLib.WMOSearchController()

    ''' <summary>
    ''' Shared across every instance and reassigned by each constructor, so all instances log
    ''' through the logger of the most recently built one.
    ''' </summary>
    Shared Logger As Logger

    ''' <summary>
    ''' MyBase.New has to be the first statement. Afterwards the shared Logger is replaced, and
    ''' Debug is switched on in the caller's LogConfig object itself, so anything else holding that
    ''' same config sees the change.
    ''' </summary>
    Public Sub New(LogConf As LogConfig)
        MyBase.New(LogConf)
        Logger = LogConf.GetLogger()
        LogConf.Debug = True
    End Sub

    ' checks input for being not empty
    Private Function IsNotEmpty(ByVal aValue As Object) As Object
        ' Only Nothing and the empty string count as empty. Whitespace such as " " and any
        ' non-string value, including 0, False or DBNull.Value, return True. The result is a
        ' Boolean boxed as Object, which RunIndexing uses to skip an index without touching its
        ' stored value.
        If aValue IsNot Nothing Then
            Dim type As Type = aValue.GetType()
            If type Is GetType(String) Then
                ' With Option Strict off this is a late-bound string comparison; the type check
                ' above guarantees aValue is a String at this point.
                If Not aValue = "" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ' gets the type of @_wert
    Private Function return_type(ByVal _wert As Object) As Object
        ' Returns the runtime Type object, not a name; a Nothing argument makes GetType throw
        ' NullReferenceException.
        Return _wert.GetType()
    End Function

    ' gets indextype
    Public Function GetIndex_Type(ByVal idxName As Object) As String
        Try

            ' Looks up the index definition by name and reads its dwAttrType code, the same lookup
            ' every method in this class uses to decide how to treat an index.
            Dim oIndex As Object = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityAttribute, idxName)
            Dim Index_typeID As Object = oIndex.getVariableValue("dwAttrType")
            Dim Index_type As String

            ' Maps the raw code to a display label. Vector codes are listed only for base codes 1,
            ' 2, 3, 5, 7 and 32769 added to the flag. A boolean vector (4100) or a 64-bit integer
            ' vector (4107) therefore falls to Case Else here.
            Select Case Index_typeID
                Case WMObjectVariableValueTypeString
                    Index_type = "String"
                Case WMObjectVariableValueTypeInteger
                    Index_type = "Integer"
                Case WMObjectVariableValueTypeFloat
                    Index_type = "Float"
                Case WMObjectVariableValueTypeFixedPoint
                    Index_type = "Point"
                Case WMObjectVariableValueTypeBoolean
                    Index_type = "Boolean"
                Case WMObjectVariableValueTypeDate
                    Index_type = "Date"
                Case WMObjectVariableValueTypeTimeStamp
                    Index_type = "Timestamp"
                Case WMObjectVariableValueTypeCurrency
                    Index_type = "Currency"
                Case WMObjectVariableValueTypeTime
                    Index_type = "Time"
                Case WMObjectVariableValueTypeFloat
                    Index_type = "Float"
                Case WMObjectVariableValueTypeVariant
                    Index_type = "Varia´nt"
                Case WMObjectVariableValueTypeFulltext
                    Index_type = "Fulltext"
                Case WMObjectVariableValueTypeVector + 1 'String

                    Index_type = "Vektor String"
                Case WMObjectVariableValueTypeVector + 2 'Numerisch

                    Index_type = "Vektor Numerisch"
                Case WMObjectVariableValueTypeVector + 3 ' Float

                    Index_type = "Vektor Float"
                Case WMObjectVariableValueTypeVector + 5 'Date

                    Index_type = "Vektor Date"
                Case WMObjectVariableValueTypeVector + 7 ' DateTime

                    Index_type = "Vektor DateTime"
                Case WMObjectVariableValueTypeVector + 32769 'Alphanumerisch

                    Index_type = "Vektor Alpha"
                ' Any code without a label here, including flag combinations not listed above,
                ' yields the text "String Else" rather than Nothing.
                Case Else
                    Index_type = "String Else"
            End Select

            Return Index_type


        Catch ex As Exception

            ' Any failure, such as an unknown index name or an index object that is Nothing,
            ' leaves through Exit Function with the default value, so callers receive Nothing
            ' instead of a label.
            Exit Function

        End Try

    End Function

    ' runs vector indexing
    Public Function RunIndexing_Vektor(ByVal oDocument As WINDREAMLib.WMObject, ByVal Indizes() As String, ByVal aValues() As String) As Object

        ' Writes one vector index, the first name in Indizes, from the strings in aValues; further
        ' names in Indizes are not read. Returns True after Save and unlock, and False when the
        ' document is locked elsewhere, a numeric-vector value is not numeric, or an exception
        ' occurs. Returns Nothing when either array is Nothing or the only value is empty.
        Try
            ' And does not short-circuit, but both operands are plain Nothing tests. If either
            ' array is Nothing, no lock is taken and the function ends with its default, Nothing.
            If Not Indizes Is Nothing And Not aValues Is Nothing Then

                ' aLocked is checked before lock so that a document held elsewhere is left alone
                ' and retried later. Every exit path after the lock below releases it again.
                If Not oDocument.aLocked Then

                    oDocument.lock()

                    ' Both sides of And are evaluated, so an empty aValues array makes aValues(0)
                    ' throw, and the catch path saves, unlocks and returns False. A single empty
                    ' string unlocks without writing, and the function then returns Nothing
                    ' because this branch has no Return.
                    If aValues.Length = 1 And aValues(0) = "" Then

                        Logger.Warn("RunIndexing_Vektor: Indexwert ist leer/Nothing - Keine Nachindexierung")
                        oDocument.unlock()


                    Else


                        ' Only Indizes(0) is used; all of aValues goes into that one index.
                        Dim oIndexName As String = Indizes(0)

                        Logger.Debug("RunIndexing_Vektor: Indexname: " & oIndexName)
                        Logger.Debug("RunIndexing_Vektor: VEKTORFELD-Indexierung: Vorbereiten des Arrays")

                        Dim oIndex As Object = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityAttribute, oIndexName)
                        ' The raw dwAttrType code drives both the log below and the conversion; a
                        ' code not listed in the next Select logs nothing.
                        Dim Index_typeID As Object = oIndex.getVariableValue("dwAttrType")

                        Select Case Index_typeID
                            Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                                Logger.Debug("Typ des windream-Indexes: 4097 Vektor alphanumerisch")
                            Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor
                                Logger.Debug("Typ des windream-Indexes: 4098 Vektor Numerisch")
                            Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor
                                Logger.Debug("Typ des windream-Indexes: 4099 Vektor Kommazahl")
                            Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor
                                Logger.Debug("Typ des windream-Indexes: 4100 Vektor Boolean")
                            Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor
                                Logger.Debug("Typ des windream-Indexes: 4101 Vektor Date")
                            Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor
                                Logger.Debug("Typ des windream-Indexes: 4103 Vektor DateTime")
                            Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor
                                Logger.Debug("Typ des windream-Indexes: 4107 Vektor Integer(64bit)")
                            Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor
                                Logger.Debug("Typ des windream-Indexes: 36865 Vektor alphanumerisch")
                        End Select

                        ' i is the last valid position in aValues, so i = 0 means exactly one
                        ' value.
                        Dim i As Integer = aValues.Length - 1

                        Dim IndexValue As Object

                        If i = 0 Then 'Vektorfeld mit EINEM Wert füllen

                            Logger.Debug("RunIndexing_Vektor: Vektorfeld wird mit EINEM Wert gefüllt ")

                            ' ReDim on a variable declared As Object creates an Object array
                            ' through late binding, and SetVariableValue below receives that
                            ' array.
                            ReDim IndexValue(0)

                            Select Case Index_typeID
                                Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                                    IndexValue(0) = aValues(0)
                                Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor
                                    ' Spaces are removed before CInt, so "1 234" becomes 1234. A
                                    ' value outside the Int32 range throws and ends in the catch
                                    ' path.
                                    IndexValue(0) = CInt(aValues(0).Replace(" ", ""))
                                Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor
                                    Dim wert As String = aValues(0)
                                    wert = wert.ToString.Replace(" ", "")
                                    ' Dots are turned into commas before CDbl, which reads the
                                    ' current culture. Where comma is the decimal separator, "3.5"
                                    ' becomes "3,5" and yields 3.5.
                                    IndexValue(0) = CDbl(wert.Replace(".", ","))
                                Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor
                                    IndexValue(0) = CBool(aValues(0))
                                Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor
                                    IndexValue(0) = CDate(aValues(0))
                                Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor
                                    ' The DateTime vector receives the text without conversion,
                                    ' unlike the Date vector above, which goes through CDate.
                                    IndexValue(0) = aValues(0)
                                Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor
                                    ' Inner spaces are not removed on this path, so "1 234" throws
                                    ' FormatException and ends in the catch path. Leading and
                                    ' trailing spaces are accepted by the Int64 parse.
                                    IndexValue(0) = System.Convert.ToInt64(aValues(0)) 'Int64 Datentyp für Vektor
                                Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor
                                    IndexValue(0) = aValues(0)
                            End Select

                            ' If Index_typeID matched no case, IndexValue(0) is still Nothing and
                            ' this ToString throws, which sends the call to the catch path.
                            Logger.Debug("RunIndexing_Vektor: Konvertierter Wert: " & IndexValue(0).ToString)

                        Else 'Vektorfeld mit MEHREREN Werten füllen

                            Logger.Debug("RunIndexing_Vektor: Vektorfeld wird mit MEHREREN Werten gefüllt ")

                            ' ReDim IndexValue(i) gives aValues.Length slots, and Zahler fills
                            ' them in the same order as aValues.
                            ReDim IndexValue(i)
                            Dim Zahler As Integer = 0
                            For Each element In aValues
                                Select Case Index_typeID
                                    Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor
                                        Dim StringVal As String = element.Replace(" ", "")
                                        ' The parsed Int64 is assigned back into the String
                                        ' variable, so the slot holds the number's text: " 4 2 "
                                        ' is stripped to "42", parsed, and stored as "42".
                                        StringVal = System.Convert.ToInt64(StringVal)
                                        IndexValue(Zahler) = StringVal
                                    Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                                        IndexValue(Zahler) = element
                                    Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor

                                        Dim StringVal As String = element.Replace(" ", "")
                                        Dim intVal As Object
                                        ' Prüfen der Werte, da Standard VSNumeric bei Kommazahlen nicht funktioniert
                                        If IsNumeric(StringVal) Then
                                            ' CInt is tried first. A value outside the Int32
                                            ' range, e.g. "3000000000", throws OverflowException
                                            ' and is parsed as Int64 instead.
                                            Try
                                                intVal = CInt(StringVal)
                                            Catch ex As Exception
                                                Logger.Debug("Wert muss in Int64 konvertiert werden")
                                                intVal = System.Convert.ToInt64(StringVal)
                                            End Try
                                        Else
                                            ' A non-numeric element ends the call with False
                                            ' before SetVariableValue, so nothing of the array is
                                            ' written; the lock is released.
                                            oDocument.unlock()
                                            Return False
                                        End If

                                        IndexValue(Zahler) = intVal

                                    Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor
                                        ' Uses the same dot-to-comma swap as the single-value
                                        ' path, done before the spaces are removed; swapping first
                                        ' or stripping first gives the same text.
                                        IndexValue(Zahler) = CDbl(element.Replace(".", ",").Replace(" ", ""))
                                    Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor
                                        IndexValue(Zahler) = CBool(element)
                                    Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor
                                        IndexValue(Zahler) = CDate(element)
                                    Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor
                                        IndexValue(Zahler) = element
                                    Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor
                                        IndexValue(Zahler) = element
                                    ' Codes not listed, including any code that is not a vector,
                                    ' keep the original string.
                                    Case Else
                                        IndexValue(Zahler) = element
                                End Select

                                Zahler += 1
                            Next

                        End If

                        ' The whole array is passed in one call. Nothing in this method reads the
                        ' stored vector first; merging with existing entries is done by
                        ' GetVektorArray.
                        oDocument.SetVariableValue(oIndexName, IndexValue)
                        Logger.Debug("RunIndexing_Vektor: 'SetVariableValue' für VEKTOR erfolgreich")
                        ' Save runs before unlock so the value is committed while this call still
                        ' holds the lock.
                        oDocument.Save()
                        oDocument.unlock()
                        Logger.Debug("RunIndexing_Vektor: Indexierung erfolgreich beendet (Save und Unlock durchgeführt)")

                        Return True

                    End If

                Else

                    ' No lock was taken on this path, so nothing needs releasing. False lets the
                    ' caller retry on a later run.
                    Logger.Warn("RunIndexing_Vektor: Dokument ist gesperrt, Indexierung erst im nächsten Durchlauf!")

                    Return False

                End If

            Else

            End If

        Catch ex As Exception
            Logger.Error(ex)
            ' The catch still saves before unlocking, so a value already set before the failure is
            ' committed even though False is returned.
            oDocument.Save()
            oDocument.unlock()
            Return False
        End Try

    End Function

    ' runs indexing on the respective document
    Public Function RunIndexing(
        ByVal oDocument As WINDREAMLib.WMObject,
        ByVal Indizes() As String,
        ByVal aValues() As Object,
        ByVal Objekttyp As String
        ) As Object
        ' Writes each name in Indizes with the value at the same position in aValues, after making
        ' sure the document has object type Objekttyp. aValues needs at least as many entries as
        ' Indizes; otherwise aValues(zahler) throws and the catch path returns False. Vector
        ' indexes differ: each one receives all of aValues as its array. Return values are True,
        ' False, or Nothing when an array is Nothing or the only value is empty.
        Try
            If Not Indizes Is Nothing And Not aValues Is Nothing Then

                If Not oDocument.aLocked Then

                    ' The lock is taken before any write, including the object type change, and
                    ' each exit path below releases it.
                    oDocument.lock()

                    Dim oValue As Object

                    Dim zahler As Integer = 0

                    ' aValues(0) = "" is a late-bound comparison on an Object. A single Nothing
                    ' element also compares equal to the empty string, so that case also unlocks
                    ' and returns Nothing.
                    If aValues.Length = 1 And aValues(0) = "" Then

                        Logger.Debug("Indexwert ist leer/Nothing - Keine Indexierung")
                        oDocument.unlock()

                    Else

                        Dim oIndexName As String

                        ' Compares by name and assigns a new object type only when the names
                        ' differ.
                        If oDocument.aObjectType.aName = Objekttyp Then 'Prüfung ob nativer Objekttyp
                            Logger.Debug("Objekttyp war bereits gesetzt")
                        Else
                            ' Replaces the document's object type with the one named Objekttyp,
                            ' looked up with the WMEntityObjectType code. If that lookup throws,
                            ' the catch path saves, unlocks and returns False.
                            oDocument.aObjectType = oWMSession.GetWMObjectByName(WMEntityObjectType, Objekttyp)
                            Logger.Debug("Objekttyp war Standard und wurde in '" & Objekttyp & "' geändert.")
                        End If

                        Try
                            ' Saved at once so the object type change is committed before any
                            ' index is written. Later failures in the loop do not undo it. If this
                            ' Save fails, the document is unlocked and nothing is indexed.
                            oDocument.Save()
                        Catch ex As Exception
                            Logger.Error(ex)
                            oDocument.unlock()
                            RunIndexing = False
                            Exit Function
                        End Try

                        ' zahler runs alongside element, so Indizes(zahler) and element are the
                        ' same name, and aValues(zahler) is its value.
                        For Each element In Indizes 'in Schleife werden alle Indizes bearbeitet
                            oIndexName = element
                            Dim oIndex As Object = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityAttribute, Indizes(zahler))
                            Dim Index_typeID As Object = oIndex.getVariableValue("dwAttrType")
                            ' A value that is Nothing or "" skips this index and leaves its stored
                            ' value unchanged; zahler still advances, so the pairs stay aligned.
                            If IsNotEmpty(aValues(zahler)) Then 'Prüfen ob überhaupt ein Wert vorhanden ist

                                ' At most one of these flags is set per index. Together with
                                ' oVectValue, they choose which SetVariableValue form is used
                                ' further down, re-converting the value with the matching CInt,
                                ' CDate, CBool or CDbl.
                                Dim setVar_String As Boolean = False
                                Dim setVar_Date As Boolean = False
                                Dim setVar_Boolean As Boolean = False
                                Dim setVar_Float As Boolean = False
                                Dim oVectValue As Boolean = False

                                Logger.Debug("Indexierung von Index '" & oIndexName & "'")

                                ' oConvertValue holds the raw value for the chosen type. oValue,
                                ' declared outside the loop, receives the converted result for
                                ' scalar types.
                                Dim oConvertValue = aValues(zahler)

                                Select Case Index_typeID

                                    ' setVar_String

                                    Case WMObjectVariableValueTypeString

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeString")
                                        oValue = CStr(oConvertValue)
                                        Logger.Debug(String.Format("OConvertValue.Length [{0}] - Content/Value: [{1}]", {CStr(oValue.ToString().Length), oValue}))

                                        ' setVar_Integer

                                    Case WMObjectVariableValueTypeInteger 'Integer

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeInteger")

                                        ' Spaces are stripped, and a non-numeric value is only
                                        ' logged. CInt below then throws, and the catch path saves
                                        ' the indexes written so far and returns False. Example:
                                        ' "1 250" becomes 1250.
                                        oConvertValue = oConvertValue.ToString.Replace(" ", "")
                                        If Not IsNumeric(oConvertValue) Then
                                            Logger.Debug("Achtung: Value '" & oConvertValue & "' kann nicht in Zahl konvertiert werden!")
                                        End If
                                        oConvertValue = oConvertValue.ToString.Replace(" ", "")
                                        oValue = CInt(oConvertValue)
                                        ' setVar_String marks the integer path: the later write
                                        ' strips spaces again and calls CInt once more, giving the
                                        ' same number.
                                        setVar_String = True

                                        ' setVar_Float

                                    Case WMObjectVariableValueTypeFloat 'Float

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFloat")
                                        oConvertValue = oConvertValue.ToString.Replace(" ", "")
                                        ' Float gets no flag, so its Double goes through the
                                        ' general write below, including the 512-character check
                                        ' on its text.
                                        oValue = CDbl(oConvertValue)
                                        ' setVar_FixedPoint

                                    Case WMObjectVariableValueTypeFixedPoint

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFixedPoint")
                                        oConvertValue = oConvertValue.ToString.Replace(" ", "")
                                        oValue = CDbl(oConvertValue)
                                        ' FixedPoint is parsed like Float but flagged, so the
                                        ' write re-applies CDbl after removing spaces.
                                        setVar_Float = True

                                        ' setVar_Boolean

                                    Case WMObjectVariableValueTypeBoolean

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeBoolean")
                                        ' CBool reads "True"/"False" or numeric text; anything
                                        ' else throws and takes the catch path.
                                        oValue = CBool(oConvertValue)
                                        setVar_Boolean = True

                                        ' setVar_Date

                                    Case WMObjectVariableValueTypeDate

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeDate")
                                        ' Date is kept as given and converted by CDate only at
                                        ' write time, so text that CDate cannot read fails there
                                        ' rather than here.
                                        setVar_Date = True
                                        oValue = oConvertValue

                                        ' set as timestamp

                                    Case WMObjectVariableValueTypeTimeStamp

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeTimeStamp")
                                        ' The timestamp is written as a Double through the general
                                        ' write path.
                                        oValue = CDbl(oConvertValue)

                                        ' set as currency

                                    Case WMObjectVariableValueTypeCurrency

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeCurrency")
                                        ' CurrencyWrapper makes COM interop pass the Decimal as a
                                        ' COM currency value rather than as a plain number.
                                        Dim val_currency As System.Runtime.InteropServices.CurrencyWrapper = New System.Runtime.InteropServices.CurrencyWrapper(CDec(oConvertValue))
                                        oValue = val_currency

                                        ' setVar_Time

                                    Case WMObjectVariableValueTypeTime

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeTime")
                                        ' Time values pass through unconverted and take the
                                        ' general write path.
                                        oValue = oConvertValue

                                        ' setVar_Float

                                    Case WMObjectVariableValueTypeFloat

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFloat")
                                        oValue = CStr(oConvertValue)

                                        ' setVar_variant

                                    Case WMObjectVariableValueTypeVariant

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeVariant")
                                        ' Variant and Fulltext values are written as text.
                                        oValue = CStr(oConvertValue)

                                    Case WMObjectVariableValueTypeFulltext

                                        Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFulltext")
                                        oValue = CStr(oConvertValue)

                                        ' set as vector; missing datatypes

                                    Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4097 Vektor alphanumerisch")
                                        ' Each vector case only logs and sets oVectValue. The
                                        ' array itself is built after the Select, from all of
                                        ' aValues.
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4098 oIsVector Numerisch")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4099 Vektor Kommazahl")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4100 Vektor Boolean")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4101 Vektor Date")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4103 Vektor DateTime")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor

                                        Logger.Debug("Typ des windream-Indexes: 4107 Integer 64bit")
                                        oVectValue = True

                                    Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor

                                        Logger.Debug("Typ des windream-Indexes: 36865 Vektor alphanumerisch")
                                        oVectValue = True

                                    Case Else

                                        ' break down if nothing fits

                                        Logger.Debug(String.Format("Typ des windream-Indexes [{0} - Typ: {1} ] konnte nicht bestimmt werden!", oIndexName, Index_typeID.ToString))
                                        Logger.Debug("Versuch des Auslesens (vType): " & Index_typeID)
                                        ' An unrecognised type code sets oValue to the empty
                                        ' string, which the general write below stores, so the
                                        ' index is overwritten with "".
                                        oValue = ""

                                End Select

                                ' The two oVectValue checks separate scalar writes from the vector
                                ' branch. For the values set above, ToString does not return
                                ' Nothing, so the inner test passes.
                                If Not oVectValue Then

                                    If Not oValue.ToString Is Nothing Then

                                        Logger.Debug("Konvertierter Wert: '" & oValue.ToString() & "'")

                                    End If

                                End If

                                If Not oVectValue Then

                                    If Not oValue.ToString Is Nothing Then

                                        Logger.Debug("Versuch dem Dok einen Index zuzuweisen: oDocument.SetVariableValue(" & element & ", " & oValue & ")")

                                        If setVar_String Then
                                            oValue = oValue.ToString.Replace(" ", "")
                                            ' oValue already holds the CInt result; it is turned
                                            ' back into text, stripped and parsed again, so the
                                            ' stored value is the same integer.
                                            oDocument.SetVariableValue(element, CInt(oValue))

                                        ElseIf setVar_Date Then
                                            ' CDate converts at write time using the current
                                            ' culture; an unreadable date throws into the catch
                                            ' path.
                                            oDocument.SetVariableValue(element, CDate(oValue))

                                        ElseIf setVar_Boolean Then
                                            oDocument.SetVariableValue(element, CBool(oValue))

                                        ElseIf setVar_Float Then
                                            oValue = oValue.ToString.Replace(" ", "")
                                            oDocument.SetVariableValue(element, CDbl(oValue))

                                        Else
                                            ' Text longer than 512 characters is cut: a
                                            ' 600-character value is stored as its first 511
                                            ' characters, while the info log below still shows the
                                            ' full value.
                                            If oValue.ToString().Length <= 512 Then
                                                oDocument.SetVariableValue(element, oValue)
                                            Else
                                                Logger.Info(String.Format("Will not set indexvalue of index [{0}] with the full length as Length > 512 [{1}]", element, CStr(oValue.ToString().Length)))
                                                oDocument.SetVariableValue(element, CStr(oValue.ToString().Substring(0, 511)))
                                            End If
                                        End If

                                        Logger.Info(String.Format("Index '{0}' was written with value '{1}'", element, oValue))
                                        Logger.Info("")

                                    Else
                                        Logger.Warn("Kein Indexwert vorhanden")
                                    End If

                                Else 'VEKTORFELD

                                    Logger.Debug("VEKTORFELD: Vorbereiten des Arrays")
                                    Dim vekVal() As Object
                                    ' The vector length is the count of all of aValues, not the
                                    ' single aValues(zahler) used for scalar indexes.
                                    Dim anzahl_Werte As Integer = aValues.Length

                                    ' Only a one-value boolean vector takes this branch. Every
                                    ' other vector, even with a single value, is built from all of
                                    ' aValues by the loop branch below.
                                    If anzahl_Werte = 1 And Index_typeID = WMObjectVariableValueTypeVector + 4 Then 'Index = Vektor
                                        '' Bei einem Boolean-Vektorindex mit nur einen Wert muss man anders arbeiten,
                                        '' ansonsten gibt er immer TRUE zurück. Das liegt daran, dass die windream Indexierung
                                        '' den Boolean-Wert immer als Boolean-Vektor behandelt, d.h. wenn man in die VB-Zahl 0 adressiert,
                                        '' steht der Wert ab 1Byte und nicht ab 4Byte. Von daher muss man anders reinschalten bzw. so behandeln wie zB Time!

                                        Logger.Debug("Vektorfeld wird mit EINEM Wert gefüllt ")
                                        ReDim vekVal(0)

                                        ' Inside this branch Index_typeID is always Vector + 4, so
                                        ' only the boolean case runs.
                                        Select Case Index_typeID
                                            Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor
                                                vekVal(0) = CStr(oConvertValue) 'Alpha-Vektor
                                            Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                                                vekVal(0) = CStr(oConvertValue) 'Alpha-Vektor
                                            Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor
                                                oConvertValue = oConvertValue.ToString.Replace(" ", "")
                                                vekVal(0) = CInt(oConvertValue) 'Numeric-Vektor

                                            Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor


                                                Dim vekInt As String = CStr(oConvertValue)
                                                vekInt = vekInt.ToString.Replace(" ", "")
                                                vekVal(0) = CDbl(vekInt.Replace(".", ",")) 'Float-Vektor

                                            Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor
                                                vekVal(0) = CBool(oConvertValue) 'Boolean-Vektor'' Bei einem Boolean-Vektorindex mit nur einen Wert muss man anders arbeiten,
                                                '' ansonsten gibt er immer TRUE zurück. Das liegt daran, dass die windream Indexierung
                                                '' den Boolean-Wert immer als Boolean-Vektor behandelt, d.h. wenn man in die VB-Zahl 0 adressiert,
                                                '' steht der Wert ab 1Byte und nicht ab 4Byte. Von daher muss man anders reinschalten bzw. so behandeln wie zB Time!

                                            Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor
                                                vekVal(0) = CDate(oConvertValue) 'Date-Vektor
                                            Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor
                                                vekVal(0) = System.Convert.ToInt64(oConvertValue) 'Integer(64bit)-Vektor
                                            Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor
                                                vekVal(0) = oConvertValue 'DateTime-Vektor
                                            Case Else
                                                vekVal(0) = CStr(oConvertValue) 'Alpha-Vektor
                                        End Select

                                        Logger.Debug("Konvertierter Wert: " & vekVal(0).ToString)

                                    Else 'Vektor ist größer 1

                                        Logger.Debug("Vektorfeld wird mit MEHREREN Werten gefüllt ")

                                        '--------------------------------------------------

                                        Select Case Index_typeID

                                            ' Each case sizes vekVal to anzahl_Werte and fills it
                                            ' in aValues order; only the conversion differs.
                                            Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    vekVal(zaehlerVektor) = CStr(IndexWert)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)
                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next


                                            Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    vekVal(zaehlerVektor) = CStr(IndexWert)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next


                                            Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    ' There is no space stripping on this path.
                                                    ' Convert.ToInt64 accepts leading and trailing
                                                    ' spaces but throws on inner ones, sending the call
                                                    ' to the catch path.
                                                    vekVal(zaehlerVektor) = System.Convert.ToInt64(IndexWert)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next

                                            Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    ' Spaces are removed before CInt, e.g. "1 000"
                                                    ' becomes 1000. A value beyond the Int32 range
                                                    ' throws here, because this loop has no Int64 retry.
                                                    Dim vekInt As String = IndexWert.ToString.Replace(" ", "")
                                                    vekVal(zaehlerVektor) = CInt(vekInt)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next

                                            Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    Dim vekInt As String = CStr(IndexWert)
                                                    vekInt = vekInt.ToString.Replace(" ", "")
                                                    ' Dots become commas, as in the scalar float vector
                                                    ' path, and then CDbl reads the text in the current
                                                    ' culture.
                                                    vekVal(zaehlerVektor) = CDbl(vekInt.Replace(".", ","))
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next

                                            Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    Dim vekInt As String = IndexWert.ToString()
                                                    ' CBool accepts "True"/"False" and numeric text,
                                                    ' where "0" gives False and any other number gives
                                                    ' True.
                                                    vekVal(zaehlerVektor) = CBool(vekInt)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next

                                            Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor

                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    Dim vekInt As String = IndexWert.ToString()
                                                    ' CDate reads the text in the current culture.
                                                    vekVal(zaehlerVektor) = CDate(vekInt)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)

                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next

                                            Case Else
                                                ' Any other vector code stores each value as text.
                                                ReDim vekVal(anzahl_Werte - 1)
                                                Dim zaehlerVektor As Integer = 0
                                                For Each IndexWert In aValues
                                                    vekVal(zaehlerVektor) = CStr(IndexWert)
                                                    Logger.Debug("Konvertierter Wert: (" & CStr(zaehlerVektor) & ")" & vekVal(zaehlerVektor).ToString)
                                                    zaehlerVektor = zaehlerVektor + 1

                                                Next
                                        End Select

                                        '----------------
                                    End If

                                    ' The built array is written in one call. Save happens only
                                    ' once, after all indexes.
                                    oDocument.SetVariableValue(element, vekVal)
                                    Logger.Info(String.Format("Vektor-Index '{0}' was written!", element))
                                    Logger.Info("")

                                End If

                            Else
                                Logger.Debug("Array der Indexwerte ist leer/Nothing - Keine Nachindexierung")
                            End If

                            ' zahler is incremented for skipped indexes too, keeping Indizes and
                            ' aValues paired.
                            zahler += 1

                        Next

                        ' One Save covers every index set in the loop, and then the lock is
                        ' released. True means every name was processed without an exception.
                        oDocument.Save()
                        oDocument.unlock()
                        Logger.Debug("Indexierung erfolgreich beendet (Save und Unlock durchgeführt)")
                        Logger.Debug("")
                        Return True

                    End If

                Else

                    Logger.Warn("Dokument ist gesperrt, Indexierung erst im nächsten Durchlauf!")
                    Return False

                End If

            Else

            End If

        Catch ex As Exception
            Logger.Error(ex)
            ' The catch saves before unlocking, so indexes already set in this call and the object
            ' type change stay committed even though False is returned.
            oDocument.Save()
            oDocument.unlock()
            Return False
        End Try
    End Function

    '' langer Ablauf
    ''Modus vorzufügen bzw subIndex anzuhängen
    '' - alle Indexe vorher füllen (bei SubIndex einmalig, danach nur vorbefüllen)
    '' - checken ob Vektorindex
    '' - checken ob Vektorindex schon Werte enthält
    ''     - wenn keine Werte vorhanden
    ''         - einfach alle Werte als Vektorindex übergeben(compilieren innerhalb dieser Funktion)
    ''     - wenn Werte vorhanden
    ''         - duplikate checken welche enthalten sind(bedingung und entsprechende konf prüfen
    ''         - Arr der bestehenden Werte aufbauen
    ''         - übergebene mit bestehenden abgleichen ( ist übergebener bereits in bestehenden enthalten ; wenn nein - neuen Wert hinzufügen
    ''         - compilieren der neuen Werte innerhalb der aufrufenden Funktion
    Public Function GetVektorArray(oDocument As WINDREAMLib.WMObject, ByVal oIndexName As String, ByVal NIIndexe As Object, ByVal CheckDuplikat As Boolean) As Object
        ' Returns the array to write into vector index oIndexName: the document's stored entries
        ' as text, followed by the non-Nothing values of NIIndexe, with duplicates dropped when
        ' CheckDuplikat is True. Returns Nothing for a non-vector index, and on any exception
        ' after setting ClassCurrent.MessageError. Example with CheckDuplikat: stored {"A","B"}
        ' and new {"B","C"} give {"A","B","C"}.
        Try
            Dim vekVal() As Object
            ''check ob Vektorfeld
            If GetCheckIsVector(oIndexName) = False Then
                Return Nothing
            Else

                Dim DoubletteBereitsEnthalten As Boolean = False
                Dim i As Integer = 0

                Dim BestehendeIndexwerteAlsVektor = oDocument.GetVariableValue(oIndexName)

                If Not BestehendeIndexwerteAlsVektor Is Nothing Then



                    ' Only a value whose type name contains "System.Object", as an Object()
                    ' array's "System.Object[]" does, is merged. Any other non-Nothing value
                    ' leaves vekVal unset, so the Length read below throws and the catch returns
                    ' Nothing.
                    If BestehendeIndexwerteAlsVektor.GetType.ToString.Contains("System.Object") Then

                        If Not CheckDuplikat Then

                            ' Without the duplicate check, every stored entry is copied as text,
                            ' and a Nothing entry makes ToString throw. ReDim Preserve grows the
                            ' array by one slot per value and keeps the earlier slots.
                            For Each bestehenderIndexwertEnumerator In BestehendeIndexwerteAlsVektor
                                ReDim Preserve vekVal(i)
                                vekVal(i) = bestehenderIndexwertEnumerator.ToString
                                i = i + 1
                            Next

                            ' New values are appended after the stored ones, skipping Nothing,
                            ' with no comparison, so repeats are kept.
                            For Each NeuerIndexwert In NIIndexe
                                If Not NeuerIndexwert Is Nothing Then
                                    ReDim Preserve vekVal(i)
                                    vekVal(i) = NeuerIndexwert.ToString
                                    i = i + 1
                                End If
                            Next
                            '--
                        Else
                            Logger.Debug("Duplikatprüfung soll durchgeführt werden.")
                            '' prüfen welche bestehenden enthalten sind und gleichzeitig ein Array mit diesen aufbauen
                            For Each bestehenderIndexwertEnumerator In BestehendeIndexwerteAlsVektor
                                ' The duplicate branch skips Nothing stored entries instead of
                                ' converting them.
                                If Not bestehenderIndexwertEnumerator Is Nothing Then
                                    ReDim Preserve vekVal(i)
                                    vekVal(i) = bestehenderIndexwertEnumerator.ToString
                                    Logger.Debug("Value (" & i & ") " & bestehenderIndexwertEnumerator.ToString)
                                    i = i + 1
                                End If
                            Next

                            '' prüfen welche neuen Indizes tatsächlich enthalten sind


                            For Each NeuerIndexwert In NIIndexe

                                If Not NeuerIndexwert Is Nothing Then
                                    ''wenn Wert noch nicht im bestehenden enthalten ist, dann auffüllen
                                    If Not vekVal.Contains(NeuerIndexwert) Then
                                        Logger.Debug("New Value (" & i & ") " & NeuerIndexwert.ToString)

                                        ReDim Preserve vekVal(i)
                                        vekVal(i) = NeuerIndexwert.ToString
                                        i = i + 1
                                    Else
                                        Logger.Debug("Value '" & NeuerIndexwert.ToString & "' bereits in Vektorfeld enthalten")


                                    End If
                                End If

                            Next
                        End If

                    End If


                Else
                    ''wenn nicht, CompIndex immer mit allen Werten auffüllen

                    Logger.Debug("Vektorfeld ist noch leer....")

                    ' An empty stored vector starts from NIIndexe alone. With CheckDuplikat, the
                    ' first value goes in unchecked while vekVal is still Nothing, and later ones
                    ' are compared with what has been added, so {"X","X","Y"} gives {"X","Y"}.
                    For Each NeuerIndexwert In NIIndexe

                        If Not NeuerIndexwert Is Nothing Then
                            If CheckDuplikat Then
                                If Not vekVal Is Nothing Then
                                    If Not vekVal.Contains(NeuerIndexwert) Then
                                        ReDim Preserve vekVal(i)
                                        vekVal(i) = NeuerIndexwert.ToString
                                        i = i + 1
                                    Else
                                        Logger.Debug("Value '" & NeuerIndexwert.ToString & "' bereits in Array enthalten")
                                    End If
                                Else

                                    ReDim Preserve vekVal(i)
                                    vekVal(i) = NeuerIndexwert.ToString
                                    i = i + 1
                                End If
                            Else
                                ReDim Preserve vekVal(i)
                                vekVal(i) = NeuerIndexwert.ToString
                                i = i + 1
                            End If
                        End If

                    Next


                End If

                ' If no value was collected, vekVal is still Nothing and this Length read throws,
                ' so empty input ends in the catch with Nothing and MessageError set.
                Logger.Debug("Return ValueArray: length " & CStr(vekVal.Length))

                ' The result holds only strings, so the caller writes it as an array of text
                ' whatever the index's element type.
                Return vekVal
            End If

        Catch ex As Exception
            Logger.Error(ex)
            ClassCurrent.MessageError = True
            Return Nothing
        End Try
    End Function

    ' checks if index is of type vector
    Public Function GetCheckIsVector(ByVal oIndexname As String) As Object
        ' Has no Try, so a failed lookup throws to the caller. Returns True for exactly the eight
        ' listed vector codes. Every base type and any other code, including unlisted vector codes
        ' such as Vector + 6, returns False after logging.
        Dim oIndex As Object = oWMSession.GetWMObjectByName(WINDREAMLib.WMEntity.WMEntityAttribute, oIndexname)
        Dim Index_typeID As Object = oIndex.getVariableValue("dwAttrType")

        ' The non-vector cases only log and fall through to the False below.
        Select Case Index_typeID
            Case WMObjectVariableValueTypeString
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeString")
            Case WMObjectVariableValueTypeInteger
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeInteger")
            Case WMObjectVariableValueTypeFloat
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFloat")
            Case WMObjectVariableValueTypeFixedPoint
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFixedPoint")
            Case WMObjectVariableValueTypeBoolean
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeBoolean")
            Case WMObjectVariableValueTypeDate
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeDate")
            Case WMObjectVariableValueTypeTimeStamp
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeTimeStamp")
            Case WMObjectVariableValueTypeCurrency
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeCurrency")
            Case WMObjectVariableValueTypeTime
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeTime")
            Case WMObjectVariableValueTypeFloat
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFloat")
            Case WMObjectVariableValueTypeVariant
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeVariant")
            Case WMObjectVariableValueTypeFulltext
                Logger.Debug("Typ des windream-Indexes: WMObjectVariableValueTypeFulltext")
            Case WMObjectVariableValueTypeVector + 1 '4097 alphanumerisch Vektor
                Logger.Debug("Typ des windream-Indexes: 4097 Vektor alphanumerisch")
                Return True
            Case WMObjectVariableValueTypeVector + 2 '4098 Numerisch Vektor
                Logger.Debug("Typ des windream-Indexes: 4098 oIsVector Numerisch")
                Return True
            Case WMObjectVariableValueTypeVector + 3 '4099 Kommazahl Vektor
                Logger.Debug("Typ des windream-Indexes: 4099 Vektor Kommazahl")
                Return True
            Case WMObjectVariableValueTypeVector + 4 '4100 Boolean Vektor
                Logger.Debug("Typ des windream-Indexes: 4100 Vektor Boolean")
                Return True
            Case WMObjectVariableValueTypeVector + 5 '4101 Date Vektor
                Logger.Debug("Typ des windream-Indexes: 4101 Vektor Date")
                Return True
            Case WMObjectVariableValueTypeVector + 7 '4103 DateTime Vektor
                Logger.Debug("Typ des windream-Indexes: 4103 Vektor DateTime")
                Return True
            Case WMObjectVariableValueTypeVector + 11 '4107 Integer Vektor
                Logger.Debug("Typ des windream-Indexes: 4107 Integer 64bit")
                Return True
            Case WMObjectVariableValueTypeVector + 32769 '36865 alphanumerisch Vektor
                Logger.Debug("Typ des windream-Indexes: 36865 Vektor alphanumerisch")
                Return True
            Case Else
                Logger.Debug(String.Format("GetCheckISVektor Typ des windream-Indexes [{0} - Typ: {1} ] konnte nicht bestimmt werden!", oIndexname, Index_typeID.ToString))
        End Select

        ' A Boolean boxed as Object; GetVektorArray compares it with False.
        Return False

    End Function

    '' retrieves value of given param for given file
    Public Function GetValueforIndex(ByVal _fullfilepath As String, ByVal _indexname As String) As Object
        ' Loads the document by path and returns the index value as text. ToString of a vector
        ' value gives the array's type name, e.g. "System.Object[]", not its entries.
        Try
            Dim indexValue As Object = Nothing
            Dim oDokument As WINDREAMLib.WMObject = Nothing
            oDokument = oWMSession.GetWMObjectByPath(WMEntityDocument, _fullfilepath)
            indexValue = oDokument.GetVariableValue(_indexname)
            Return indexValue.ToString

        Catch IdxEx As Exception
            ' Any failure, including a missing document or a Nothing value whose ToString throws,
            ' returns Nothing instead of raising.
            Return Nothing
        End Try
    End Function

    '' retrieves value of given param for given windream-file
    Public Function GetValueforIndex_WMFile(ByVal _dok As WINDREAMLib.WMObject, ByVal _indexname As String) As Object
        ' Works like GetValueforIndex for an already loaded object. Any exception, such as
        ' ToString on a Nothing value, gives Nothing instead.
        Try
            Dim indexValue As Object = Nothing
            indexValue = _dok.GetVariableValue(_indexname)
            Return indexValue.ToString

        Catch IdxEx As Exception
            Return Nothing
        End Try
    End Function
End Class
