Option Compare Text
Imports System.Xml
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Module Globals_Renamed
    Public gOwnerBank As String
    Public gBAccIDColl As Collection
    Public gCurIDColl As Collection
    Public g_BaseCurrencyID As Integer
    Public g_BaseCurrency As String
    Public g_RevRatePresent As Boolean
    Public g_useReverseRate As Boolean
    Function FieldToFile(ByVal FValue As Object, ByVal FLength As Integer, Optional FillCharacter As String = " ") As String
        'If the field is null, nothing or empty, assigns a blank string as value
        'If FValue is longer than the field length, it truncates it
        'If it is shorter, it fills it to the right with the defined filling character
        If IsNothing(FValue) Or IsDBNull(FValue) Then
            ' A null value yields FLength fill characters.
            FValue = ""
        Else
            ' The value is trimmed before it is measured. For example, "AB" with length 5 and fill
            ' "0" gives "AB000", and "ABCDEFG" with length 3 gives "ABC".
            FValue = Trim(CStr(FValue))
        End If
        If Len(FValue) > FLength Then
            FieldToFile = Left(CStr(FValue), FLength)
        Else
            FieldToFile = CStr(FValue) & New String(CChar(FillCharacter), FLength - Len(FValue))
        End If
    End Function
    Public Function InitCurrency(ByRef SAFConnect As SAFTypeLibNET.ISAFConnect) As Boolean
        '------------------------------------------------------------------------
        'Objective:     Initialize the Currencies colections
        'Parameters:    SAFConnect ISAFConnect
        'Return value:  True if OK/False otherwise
        'Modified:      10/10/2003
        '------------------------------------------------------------------------
        On Error Resume Next
        Dim tCurStr As String
        Dim cur As ISAFObject
        Dim myParams As ISAFParams

        ' Runs the lookup only while no base currency is known. A non-numeric option leaves the ID
        ' at 0, so the next call tries again.
        If g_BaseCurrencyID = 0 Then
            tCurStr = CStr(SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency"))
            If (IsNumeric(tCurStr)) Then
                g_BaseCurrencyID = CInt(tCurStr)
            Else
                g_BaseCurrencyID = 0
            End If
            cur = SAFConnect.Parent.InitObject("GRCurrency", , "ID=" & g_BaseCurrencyID)
            If Not cur.EOF Then
                g_BaseCurrency = CStr(cur.Field("Code"))
            End If

            myParams = SAFConnect.Parent.newISAFParams()
            ParamsValue(myParams, "TableName") = "GRCurrency"
            ParamsValue(myParams, "fieldName") = "RFixedRate"
            ' g_RevRatePresent is only ever set to True here, never cleared.
            If SAFConnect.Execute("FieldExists", myParams) Then
                g_RevRatePresent = True
            End If
        End If
        ' Any nonzero ID counts as success.
        If g_BaseCurrencyID Then InitCurrency = True
    End Function

    Public Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        'Adds a new attribute to a node
        Dim IntAttr As Xml.XmlAttribute

        'Creates the XML attribute
        IntAttr = domOB.CreateAttribute(AttributeName)
        IntAttr.Value = AttributeValue

        'Appends the attribute to the corresponding node
        ParentNode.SetAttributeNode(IntAttr)

        IntAttr = Nothing
    End Sub
    Public Function AddDOMElement(ByRef ParentNode As XmlElement, ByVal ElementName As String, ByVal ElementValue As Object, Optional ByVal TabNum As Integer = 0, Optional ByVal ForceNumericValue As Boolean = False, Optional ByVal CrossBorderPayment As Boolean = False) As XmlElement
        'Adds a new element to a node, with a value and a defined indentation level
        Dim NewNode As XmlElement
        Dim NSpace As String

        'Convert to string ElementValue :
        ElementValue = CStr(ElementValue)

        ' Creating the child in the parent's namespace keeps it from being written with an empty
        ' namespace declaration.
        NSpace = ParentNode.NamespaceURI

        'Appends a new line and the indentation to the parent node
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(Chr(9), TabNum)))

        'Creates the XMLNode object
        NewNode = domOB.CreateElement(ElementName, NSpace)

        'If we have a value, node is filled
        'The value is cleaned with UNIFI
        If CStr(ElementValue) <> "" Then
            ' The value is cleaned before it is stored, so text made only of rejected characters
            ' gives an empty element.
            NewNode.InnerText = UNIFI(CStr(ElementValue), CrossBorderPayment)
        End If

        'Appends the element to the corresponding node
        ParentNode.AppendChild(NewNode)


        AddDOMElement = NewNode
    End Function
    Public Sub StartDomElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal ElementName As String, Optional ByVal TabNum As Integer = 0, Optional ByVal Namespace_Renamed As String = "")
        'Adds a new element node
        Dim NSpace As String

        'Initializes the namespace to Namespace
        NSpace = Namespace_Renamed

        'If Namespace is empty, sets the namespace of the parent node
        If NSpace = "" Then
            NSpace = ParentNode.NamespaceURI
        End If

        'Appends a new line and the indentation to the parent node, and creates and appends the element object to the parent node
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ' All nodes come from domOB, so ParentNode must belong to that document.
        ChildNode = domOB.CreateElement(ElementName, NSpace)
        ParentNode.AppendChild(ChildNode)

    End Sub
    Public Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Short = 0)
        'Adds an indentation as the node's child, and destroys the object
        If TabNum Then
            ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        End If
        ' This only clears the caller's variable, and the node stays in the tree.
        ChildNode = Nothing
    End Sub
    Public dicErr As System.Collections.Generic.HashSet(Of String)
    Public tErrors() As String
    Public dicCount As Integer
    Public Sub AddError(ByRef ErrStr As String)

        If (dicErr Is Nothing) Then
            ' Duplicates are matched ignoring case, and tErrors keeps the first spelling seen.
            dicErr = New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ReDim tErrors(50)
        End If
        If (Not dicErr.Contains(ErrStr)) Then
            ' Grows the array in steps of ten before it fills. With the initial upper bound of 50,
            ' the array grows to 60 when dicCount reaches 50.
            If (dicCount + 1 > UBound(tErrors)) Then
                ReDim Preserve tErrors(dicCount + 10)
            End If
            tErrors(dicCount) = ErrStr
            dicCount = dicCount + 1
            dicErr.Add(ErrStr)
        End If

    End Sub
    ''' <summary>
    ''' Restricts text to the characters banks accept. Letters, digits and the listed punctuation
    ''' pass unchanged. Brackets and braces become parentheses and ";" becomes ",". Anything else
    ''' becomes a space, and the result is trimmed, so replaced characters at either end disappear.
    ''' </summary>
    Public Function UNIFI(ByRef Value As String, ByRef CrossBorderPayment As Boolean) As String
        Dim cont As Integer
        Dim ctact As String
        Dim clean_string As String
        Dim ctact_ascw As Integer

        clean_string = ""
        On Error Resume Next

        For cont = 1 To Len(Value)
            ctact = Mid(Value, cont, 1)
            If AscW(ctact) > 64 And AscW(ctact) < 91 Then 'A-Z
            ElseIf AscW(ctact) > 96 And AscW(ctact) < 123 Then 'a-z
            ElseIf AscW(ctact) > 47 And AscW(ctact) < 58 Then '  0-9
            ElseIf ctact = "/" Or ctact = "-" Or ctact = "?" Or ctact = ":" Or ctact = "(" Or ctact = ")" Or ctact = "." Or ctact = "," Or ctact = "'" Or ctact = "+" Or ctact = " " Then '  / - ? : ( ) . , ' + space
            ElseIf ctact = "{" Or ctact = "[" Then '  { [
                ctact = "("
            ElseIf ctact = "]" Or ctact = "}" Then ' ] }
                ctact = ")"
            ElseIf ctact = ";" Then '  ; -> ,
                ctact = ","
            Else
                ' In cross-border mode, each listed code point is folded to the plain letter
                ' shown. Otherwise the same code points are kept as they are.
                If CrossBorderPayment Then
                    ctact_ascw = AscW(ctact)
                    Select Case ctact_ascw
                        Case 228
                            ctact = "a"
                        Case 246
                            ctact = "o"
                        Case 245
                            ctact = "o"
                        Case 252
                            ctact = "u"
                        Case 382
                            ctact = "z"
                        Case 353
                            ctact = "s"
                        Case 196
                            ctact = "A"
                        Case 214
                            ctact = "O"
                        Case 213
                            ctact = "O"
                        Case 220
                            ctact = "U"
                        Case 381
                            ctact = "Z"
                        Case 352
                            ctact = "S"
                        Case Else
                            ctact = " "
                    End Select
                Else
                    ctact_ascw = AscW(ctact)
                    Select Case ctact_ascw
                        Case 228, 246, 245, 252, 382, 353, 196, 214, 213, 220, 381, 352
                        Case Else
                            ctact = " "
                    End Select
                End If

            End If
            clean_string = clean_string & ctact
        Next

        UNIFI = Trim(clean_string)
    End Function

    Public domOB As XmlDocument
End Module
