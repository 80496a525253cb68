' Turns user-entered operation records into an XML fragment stored as an event property, and reads
' them back. BuildOperationsXML sorts the caller's list in place, skips obsolete and repeated
' entries, and escapes each field into records/operations/operation elements. The database
' overload of GetOperationsXML fetches the property blob for one event, decodes it with
' XMLEncoding, and passes the text to the object overload, which rebuilds an OperationLog array.
' GetOperationsList then joins the values of the first lngOperationCount entries, using the count
' the database overload returns.
Option Strict On
Option Explicit On

Imports System.Text
Imports PQView.Core.Data
Imports PQView.Core.Logger

Public Class Operations

    '' XML Event Property used to store an array of additional user operations
    '' entered through PQView using Insert Transient Events popup window
    '' This property extends the base PQDMLib event class to hold additional fields
    '' A new event_property will be created in the database for each new event
    '' where a user has entered operations data
    Public Const PQDMEVENT_OPERATIONS_XML_NAME As String = "Operations XML"

    '' XML Encoding
    Public Shared ReadOnly XMLEncoding As Encoding = Encoding.Unicode
    Private Shared XML_PREFIX As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"

    '' XML Tags
    Public Const XML_OPERATIONS As String = "operations"
    ''' <summary>
    ''' The parser matches child elements against these names, but BuildOperationsXML writes the
    ''' same tag text as literals, so a renamed tag must be changed in both places.
    ''' </summary>
    Public Const XML_OPERATION As String = "operation"
    Public Const XML_OPERATION_SOURCENAME As String = "sourceName"
    Public Const XML_OPERATION_TAGNAME As String = "tagName"
    Public Const XML_OPERATION_TIMESTAMP As String = "timeStamp"
    Public Const XML_OPERATION_SUBSECOND As String = "subsecond"
    Public Const XML_OPERATION_VALUE As String = "value"
    Public Const XML_OPERATION_DESCRIPTION As String = "description"


    ''' <summary>
    ''' Output XML formatted string of user events
    ''' This method serializes the array of OperationLog into an XML string
    ''' </summary>
    ''' <returns>XML String</returns>
    Public Shared Function BuildOperationsXML(ByVal usrOperations As List(Of OperationLog)) As String

        ' The builder is declared outside the Try, so if an exception is caught, the text appended
        ' up to that point is still returned.
        Dim sb As New StringBuilder

        Dim XML As String
        XML = Nothing

        Try
            Dim lngCount As Long
            Dim lngOpCount As Long
            Dim idx() As String = Nothing
            Dim Op As OperationLog

            If (Not usrOperations Is Nothing) AndAlso (usrOperations.Count > 0) Then
                '' Sort array
                ReDim idx(0 To usrOperations.Count - 1)

                For lngCount = 0 To usrOperations.Count - 1
                    With usrOperations(CInt(lngCount))
                        ' Keys are compared as plain strings, not as times or numbers. With equal
                        ' timestamps, subsecond "10" sorts before "9" because "1" < "9", so
                        ' chronological order holds only when the fields share a fixed-width
                        ' format.
                        idx(CInt(lngCount)) = .timeStamp & .subsecond & DataUtils.TrimInternal(.tagName)
                    End With
                Next
                ' For each k from the end, the element at k moves right past smaller keys into the
                ' already sorted suffix, which makes this an insertion sort. Only strict > swaps,
                ' so equal keys keep their order. The idx swap keeps each key paired with its
                ' operation, and the caller's list is reordered.
                For lngCount = usrOperations.Count - 2 To 0 Step -1
                    For lngOpCount = lngCount To usrOperations.Count - 2
                        If idx(CInt(lngOpCount)) > idx(CInt(lngOpCount + 1)) Then
                            ' SWAP
                            Op = usrOperations(CInt(lngOpCount))
                            usrOperations(CInt(lngOpCount)) = usrOperations(CInt(lngOpCount + 1))
                            usrOperations(CInt(lngOpCount + 1)) = Op

                            Dim key As String = idx(CInt(lngOpCount))
                            idx(CInt(lngOpCount)) = idx(CInt(lngOpCount + 1))
                            idx(CInt(lngOpCount + 1)) = key
                        End If
                    Next
                Next
            End If


            ' The operations element sits under a records root because the parser looks for it as
            ' a child of the document element.
            sb.Append("<records>" & vbNewLine)
            sb.Append("<operations>" & vbNewLine)

            For lngCount = 0 To usrOperations.Count - 1
                If Not usrOperations(CInt(lngCount)).Obsolete Then
                    Dim dup As Boolean = False
                    ' An entry is a repeat when an earlier non-obsolete entry has the same
                    ' sourceName, tagName, timeStamp and subsecond. Value and description are
                    ' ignored, so after sorting, the first such entry is written and later ones
                    ' are dropped.
                    For lngOpCount = 0 To lngCount - 1
                        If (usrOperations(CInt(lngCount)).sourceName = usrOperations(CInt(lngOpCount)).sourceName) And (usrOperations(CInt(lngCount)).tagName = usrOperations(CInt(lngOpCount)).tagName) _
                                And (usrOperations(CInt(lngCount)).timeStamp = usrOperations(CInt(lngOpCount)).timeStamp) And (usrOperations(CInt(lngCount)).subsecond = usrOperations(CInt(lngOpCount)).subsecond) _
                                And Not usrOperations(CInt(lngOpCount)).Obsolete Then
                            dup = True
                            Exit For
                        End If
                    Next

                    If Not dup Then
                        Dim usrOperation As OperationLog = usrOperations(CInt(lngCount))

                        ' Field text is escaped so that & and < survive LoadXml.
                        sb.Append("<operation>" & vbNewLine)
                        ' SecurityElement.Escape also converts >, " and ', and returns Nothing for
                        ' a Nothing field, which concatenates as an empty element.
                        sb.Append("<sourceName>" & Security.SecurityElement.Escape(usrOperation.sourceName) & "</sourceName>" & vbNewLine)
                        sb.Append("<tagName>" & Security.SecurityElement.Escape(usrOperation.tagName) & "</tagName>" & vbNewLine)
                        sb.Append("<timeStamp>" & Security.SecurityElement.Escape(usrOperation.timeStamp) & "</timeStamp>" & vbNewLine)
                        sb.Append("<subsecond>" & Security.SecurityElement.Escape(usrOperation.subsecond) & "</subsecond>" & vbNewLine)
                        sb.Append("<value>" & Security.SecurityElement.Escape(usrOperation.value) & "</value>" & vbNewLine)
                        sb.Append("<description>" & Security.SecurityElement.Escape(usrOperation.description) & "</description>" & vbNewLine)
                        sb.Append("</operation>" & vbNewLine)

                        usrOperation = Nothing
                    End If

                End If
            Next
            sb.Append("</operations>" & vbNewLine)
            sb.Append("</records>" & vbNewLine)
        Catch ex As Exception
            Log.Warning("EventCorrelator.BuildOperationsXML", "Error building XML string from operations list: " & ex.Message)
        End Try


        XML = sb.ToString
        Return XML
    End Function

    ''' <summary>
    ''' Returns the decoded XML and sets lngOperationCount to the length of the rebuilt array. If
    ''' there is no row, an empty blob, or any exception, it returns "" and usrOperations keeps
    ''' whatever the caller passed in, so callers should rely on the count.
    ''' </summary>
    Public Shared Function GetOperationsXML(ByRef db As PQDMLib.Database, ByVal lngEventID As Long, ByRef lngOperationCount As Long, ByRef usrOperations() As OperationLog) As String

        GetOperationsXML = ""

        Dim SQL As String
        Dim XML As String

        Dim objOperations As Object

        Try
            XML = Nothing
            lngOperationCount = 0
            ' The ? placeholders are bound by position: 0 is the event id and 1 is the property
            ' name. Only the first matching row is read.
            SQL = _
                    "SELECT valueObject" & vbNewLine & _
                    "FROM EventProperty, EventPropertyValue" & vbNewLine & _
                    "WHERE (EventPropertyValue.eventPropertyID = EventProperty.id)" & vbNewLine & _
                    "AND (EventPropertyValue.eventID=?)" & vbNewLine & _
                    "AND (EventProperty.name=?)"

            Using q As PQDMLib.Query = db.Connection.CreateQuery(SQL)
                q.SetParameter(0, lngEventID)
                q.SetParameter(1, PQDMEVENT_OPERATIONS_XML_NAME)

                If q.GetNextRow Then
                    objOperations = q.GetValue(0)

                    '' BLOB object
                    XML = PQView.Core.Operations.XMLEncoding.GetString(CType(objOperations, Byte()))
                End If
            End Using

            '' Parse user added operations from the event property, XML_OPERATIONS
            If Len(Utils.FixNull(XML, "")) > 0 Then
                ' Passing a String sends the object overload down its string branch, so the text
                ' is not decoded a second time.
                GetOperationsXML = GetOperationsXML(XML, usrOperations)
                lngOperationCount = 0
                If Not (usrOperations Is Nothing) Then
                    lngOperationCount = usrOperations.Length
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Log.Warning("EventCorrelator.GetOperationsXML", "Error reading event property for operations: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Takes the info embedded in the database (saved as XML) and recreates the information in the underlying Collection object
    ''' The XML is returned
    ''' </summary>
    ''' <param name="objOperationsXML">Database Blob object of value XML or XML string</param>
    ''' <returns>String of XML</returns>
    Public Shared Function GetOperationsXML(ByVal objOperationsXML As Object, ByRef usrOperations() As OperationLog) As String
        Dim XML As String
        XML = ""

        Try
            XML = TryCast(objOperationsXML, String)
            ' In VB, comparing a String to Nothing with = is true for both Nothing and "", so an
            ' empty string also falls through to the byte-array attempt.
            If XML = Nothing OrElse XML.Length = 0 Then
                Dim XMLBin As Byte() = TryCast(objOperationsXML, Byte())
                If XMLBin IsNot Nothing AndAlso XMLBin.Length > 0 Then
                    XML = System.Text.Encoding.Unicode.GetString(XMLBin)
                End If
            End If

            'parse user added operations (xml)
            If Len(Utils.FixNull(XML, "")) > 0 Then
                Dim ops As Xml.XmlDocument
                Dim node As Xml.XmlNode
                Dim i As Long
                Dim idx As Long
                Dim count As Integer

                ops = New Xml.XmlDocument
                ' A declaration is prepended here, so the stored text must be a single root
                ' element without its own declaration, or LoadXml throws and only the warning is
                ' logged.
                ops.LoadXml("<?xml version=""1.0""?>" & vbNewLine & XML)
                '' OPERATIONS
                node = ops.DocumentElement.SelectSingleNode(XML_OPERATIONS)
                If node.HasChildNodes Then
                    count = node.ChildNodes.Count
                    If count > 0 Then
                        ' The array is sized from all child nodes. A child that is not an
                        ' operation element still takes a slot and keeps the blank defaults.
                        ReDim usrOperations(0 To count - 1)
                    End If

                    For idx = 0 To count - 1
                        ' Every field starts as "", so a missing child element reads back as empty
                        ' rather than Nothing.
                        usrOperations(CInt(idx)) = New OperationLog With {.Obsolete = False, .sourceName = "", .tagName = "", .timeStamp = "", .subsecond = "", .value = "", .description = ""}

                        With node.ChildNodes(CInt(idx))
                            If .Name = XML_OPERATION Then
                                For i = 0 To .ChildNodes.Count - 1
                                    With .ChildNodes(CInt(i))
                                        ' Unknown element names are ignored, and if a name repeats
                                        ' within one operation, the last one wins.
                                        Select Case .Name
                                            Case XML_OPERATION_SOURCENAME
                                                usrOperations(CInt(idx)).sourceName = .InnerText
                                            Case XML_OPERATION_TAGNAME
                                                usrOperations(CInt(idx)).tagName = .InnerText
                                            Case XML_OPERATION_TIMESTAMP
                                                usrOperations(CInt(idx)).timeStamp = .InnerText
                                            Case XML_OPERATION_SUBSECOND
                                                usrOperations(CInt(idx)).subsecond = .InnerText
                                            Case XML_OPERATION_VALUE
                                                usrOperations(CInt(idx)).value = .InnerText
                                            Case XML_OPERATION_DESCRIPTION
                                                usrOperations(CInt(idx)).description = .InnerText
                                        End Select
                                    End With
                                Next
                            End If
                        End With
                    Next
                End If
            End If

        Catch ex As Exception
            Log.Warning("EventCorrelator.GetOperationsXML", "Error reading event property for operations: " & ex.Message)
        End Try

        ' The return value is the source text that was parsed, not XML rebuilt from the array.
        Return XML
    End Function

    ''' <summary>
    ''' Joins the value fields of entries 0 to lngOperationCount - 1 with ": ". For example, "Open"
    ''' and "Close" give "Open: Close: ", and the trailing two characters are then cut to give
    ''' "Open: Close". A count of 0 returns Nothing. Obsolete entries are included, and the count
    ''' must not exceed the array length.
    ''' </summary>
    Public Shared Function GetOperationsList(ByRef lngOperationCount As Long, ByRef usrOperations() As OperationLog) As String
        Dim result As String
        result = Nothing

        Dim strOperationList As String
        strOperationList = Nothing

        Dim i As Long
        For i = 0 To lngOperationCount - 1
            Dim opLog As OperationLog = CType(usrOperations(CInt(i)), OperationLog)
            strOperationList = strOperationList & opLog.value & ": "
            opLog = Nothing
        Next
        If Len(strOperationList) > 0 Then
            strOperationList = Left(strOperationList, Len(strOperationList) - 2)
        End If

        result = strOperationList
        Return result
    End Function

End Class
