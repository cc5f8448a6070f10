' Holds module-wide state and helpers shared by the import and export code: a cached base
' currency, a de-duplicated list of error messages, and routines that pad fields for fixed-width
' text or build an indented XML document in domOB. The XML helpers create every node through
' domOB, so it must be assigned before AddDOMAttribute, AddDOMElement or StartDomElement is
' called. Parent nodes passed to these helpers must belong to that document. AddDOMElement passes
' each value through UNIFI, which restricts the text to a small character set.
Option Compare Text

Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFVB6Helper


Friend Module Globals
    Public gCurIDColl As Dictionary(Of String, Integer)

    Public gOwnerBank As String


    ''' <summary>
    ''' Zero means the base currency has not been read yet; InitCurrency queries the host only while
    ''' it is zero.
    ''' </summary>
    Public g_BaseCurrencyID As Integer
    Public g_BaseCurrency As String
    Public g_RevRatePresent As Boolean
    Public g_useReverseRate As Boolean

    ''' <summary>
    ''' dicErr, tErrors and dicCount together form the list kept by AddError. The set rejects
    ''' repeats, the array keeps messages in insertion order, and dicCount counts the used slots.
    ''' </summary>
    Public dicErr As HashSet(Of String)
    Public tErrors() As String
    Public dicCount As Integer

    Public domOB As XmlDocument


    'Funktsioon moodustab faili tulba, fikseerib vajaliku kirjete pikkuse (täidab puuduvad kohad tühikutega; liigsed kustutab)
    Public Function FieldToFile(FValue As Object, FLength As Integer, Optional FillCharacter As String = " ") As String

        ' Nothing and DBNull become empty, so the result is all fill characters; other values are
        ' trimmed first. Example: " AB " with FLength 5 gives "AB" plus three spaces, and
        ' "ABCDEFG" with FLength 5 gives "ABCDE".
        If IsNothing(FValue) Or IsDBNull(FValue) Then
            FValue = ""
        Else

            FValue = Trim(FValue)

        End If

        'tagastatav väärtus
        If Len(FValue) > FLength Then
            FieldToFile = Left(FValue, FLength)
        Else
            ' New String repeats only the first character of FillCharacter.
            FieldToFile = CStr(FValue) & New String(FillCharacter, FLength - Len(FValue))
        End If

    End Function

    'Siin kontrollitakse, et defaultne valuuta oleks olemas
    Public Function InitCurrency(ByRef SAFConnect As ISAFConnect) As Boolean

        ' A failing host call is skipped rather than raised, so the Boolean result is the only
        ' sign of failure. A non-numeric option leaves the ID at zero, so the next call tries
        ' again, and g_BaseCurrency keeps its old value when no row is found. The result is True
        ' only when a nonzero ID is stored.
        On Error Resume Next

100:    If g_BaseCurrencyID = 0 Then
102:        Dim tmp As String = SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", "", 0)
104:        If IsNumeric(tmp) Then
106:            g_BaseCurrencyID = CType(tmp, Integer)
            Else
108:            g_BaseCurrencyID = 0
            End If

110:        Dim GRrecordset As ISAFObject = SAFConnect.Parent.InitObject("GRCurrency", vbNullString, "ID=" & g_BaseCurrencyID, vbNullString, SAFRecordSetType.ADODB)
112:        If Not GRrecordset.EOF Then
114:            g_BaseCurrency = GRrecordset.Field("Code")
            End If

            ' Asks the host whether GRCurrency has an RFixedRate column; g_RevRatePresent is only
            ' ever set to True here, never cleared.
            Dim FParams As ISAFParams = SAFConnect.Parent.newISAFParams()
116:        ParamsValue(FParams, "TableName") = "GRCurrency"
118:        ParamsValue(FParams, "fieldName") = "RFixedRate"

120:        If SAFConnect.Execute("FieldExists", FParams) Then g_RevRatePresent = True
        End If

122:    If g_BaseCurrencyID Then InitCurrency = True

    End Function

    'Lisab elemendile vajaliku atribuudi
    Public Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        ' The attribute is created through domOB, so ParentNode must belong to that document; an
        ' existing attribute with the same name is replaced.
        Dim xmlAttrib As XmlAttribute
        xmlAttrib = domOB.CreateAttribute(AttributeName)
        xmlAttrib.Value = AttributeValue
        ParentNode.SetAttributeNode(xmlAttrib)

        xmlAttrib = Nothing

    End Sub

    'Lisab elemendile vajaliku elemendi ja elemendi väärtuse
    Public Function AddDOMElement(ByRef ParentNode As XmlElement,
                                   ByVal ElementName As String,
                                   ByVal ElementValue As Object,
                                   Optional ByVal TabNum As Integer = 0,
                                   Optional ByVal ForceNumericValue As Boolean = False,
                                   Optional ByVal CrossBorderPayment As Boolean = False
                                  ) As XmlElement

        Dim xmlChildNode As XmlElement
        Dim xmlNewNode As XmlElement
        Dim tValue As String
        Dim tNSPrefix As String


        ' Convert.ToString turns Nothing into an empty string, which later leaves the new element
        ' empty.
        tValue = Convert.ToString(ElementValue)
        tNSPrefix = ParentNode.NamespaceURI

        ' Remove consecutive spaces
        Do While tValue.Contains("  ")  ' Continues looping until no double spaces are left
            tValue = tValue.Replace("  ", " ")
        Loop

        ' A newline plus TabNum tabs goes before each element so the saved XML is indented; TabNum
        ' 2 gives CR LF and two tabs.
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ' The element takes the parent's namespace URI, so the tree stays in one namespace unless
        ' StartDomElement was given another.
        xmlNewNode = domOB.CreateElement(ElementName, tNSPrefix)

        ' Example: "Foo  Bar;" becomes "Foo Bar;" after the space loop, then "Foo Bar," after
        ' UNIFI.
        If tValue <> "" Then
            xmlNewNode.InnerText = UNIFI(tValue, CrossBorderPayment)
        End If

        ParentNode.AppendChild(xmlNewNode)

        AddDOMElement = xmlNewNode

    End Function

    'Alustab elemendi kirjutamist
    Public Sub StartDomElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal ElementName As String, Optional ByVal TabNum As Integer = 0, Optional ByVal NamespaceURI As String = "")

        ' An empty NamespaceURI means the child inherits the parent's namespace.
        If NamespaceURI = "" Then
            NamespaceURI = ParentNode.NamespaceURI
        End If

        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ' ChildNode is ByRef, so the caller's variable receives the new element and can serve as
        ' the parent for later AddDOMElement calls.
        ChildNode = domOB.CreateElement(ElementName, NamespaceURI)
        ParentNode.AppendChild(ChildNode)

    End Sub
    'Lõpetab elemendi kirjutamis
    Public Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Short = 0)

        ' With TabNum zero nothing is added, so the closing tag follows the last child directly.
        If TabNum Then
            ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        End If

        ' Clears only the caller's variable through ByRef; the element stays in the document.
        ChildNode = Nothing

    End Sub

    Public Sub AddError(ByRef ErrStr As String)

        ' The first call creates the set, using a case-insensitive comparer so messages that
        ' differ only in case count as one. It also creates an array with slots 0 to 50.
        If dicErr Is Nothing Then
            dicErr = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ReDim tErrors(50)
        End If
        If Not dicErr.Contains(ErrStr) Then
            ' Grows the array before it fills: with dicCount 50, 51 exceeds UBound 50, so the
            ' array becomes 0 to 60 with earlier messages kept.
            If dicCount + 1 > UBound(tErrors) Then ReDim Preserve tErrors(dicCount + 10)
            tErrors(dicCount) = ErrStr
            dicCount = dicCount + 1
            dicErr.Add(ErrStr)
        End If

    End Sub

    ''' <summary>
    ''' Builds a copy of Value one character at a time. ASCII letters, digits, the listed
    ''' punctuation and space pass through unchanged, braces and square brackets become parentheses,
    ''' and a semicolon becomes a comma. For any other character, CrossBorderPayment True strips the
    ''' marks from the listed accented letters, while False keeps those twelve code points;
    ''' everything else becomes a space either way. The result is trimmed, so a value made only of
    ''' replaced characters comes back empty.
    ''' </summary>
    Public Function UNIFI(ByRef Value As String, ByRef CrossBorderPayment As Boolean) As String

        Dim i As Integer
        Dim sChar As String
        Dim U As String = ""

        ' An empty Value skips the loop, and the function returns an empty string.
        On Error Resume Next
100:    For i = 1 To Len(Value)
102:        sChar = Mid(Value, i, 1)

104:        If AscW(sChar) > 64 And AscW(sChar) < 91 Then
106:        ElseIf AscW(sChar) > 96 And AscW(sChar) < 123 Then
108:        ElseIf AscW(sChar) > 47 And AscW(sChar) < 58 Then
110:        ElseIf sChar = "/" Or sChar = "-" Or sChar = "?" Or sChar = ":" Or sChar = "(" Or sChar = ")" Or sChar = "." _
           Or sChar = "," Or sChar = "'" Or sChar = "+" Or sChar = " " Then
112:        ElseIf sChar = "{" Or sChar = "[" Then
114:            sChar = "("
116:        ElseIf sChar = "]" Or sChar = "}" Then
118:            sChar = ")"
120:        ElseIf sChar = ";" Then
122:            sChar = ","
            Else
124:            If CrossBorderPayment Then
126:                Select Case AscW(sChar)
                        ' Example with CrossBorderPayment True: "Jõe & Co" gives "Joe   Co",
                        ' because õ maps to o and & becomes a space between the two existing
                        ' spaces.
                        Case 228 'ä
128:                        sChar = "a"
130:                    Case 246 'oe
132:                        sChar = "o"
                        Case 245 'oe
                            sChar = "o"
134:                    Case 252 'ue
136:                        sChar = "u"
138:                    Case 382 'ž
140:                        sChar = "z"
142:                    Case 353 'š
144:                        sChar = "s"
146:                    Case 196 'Ä
148:                        sChar = "A"
150:                    Case 214 'Oe
152:                        sChar = "O"
                        Case 213 'Oe
                            sChar = "O"
154:                    Case 220 'Ue
156:                        sChar = "U"
158:                    Case 381 'Ž
160:                        sChar = "Z"
162:                    Case 352 'Š
164:                        sChar = "S"
166:                    Case Else
168:                        sChar = " "
                    End Select
                Else
170:                Select Case AscW(sChar)
                        ' With CrossBorderPayment False these code points are kept as they are, so
                        ' "Jõe & Co" gives "Jõe   Co".
                        Case 228, 246, 245, 252, 382, 353, 196, 214, 213, 220, 381, 352
                            Exit Select
172:                    Case Else
174:                        sChar = " "
                    End Select
                End If

            End If

176:        U = U & sChar

        Next i

178:    UNIFI = Trim(U)

    End Function

End Module
