' Loads per-site datalog scale factors from a site property and multiplies sample values by the
' factor that matches a channel, a harmonic and a time. Initalize must run first: it rebuilds the
' ScaleRecord list from the property rows. Scale then looks up one record for a sample list and
' rewrites that list's samples in place. Each property row gives a validity window, and its note
' or description text lists channel groups with one factor per harmonic.
Imports PQDMLib
Imports PQView.Core.PQViewConnections
Imports PQView.Core.Logger

Namespace Data
    Public Class SampleScaler
        Implements ISampleScaler

        ''' <summary>
        ''' Name of the site property whose rows hold the scale text.
        ''' </summary>
        Protected Const m_ScalePropertyName As String = "Datalog Scale Factors"

        ''' <summary>
        ''' Filled by Initalize; Scale returns False while it is still Nothing.
        ''' </summary>
        Protected m_Scales As List(Of ScaleRecord)

        ''' <summary>
        ''' One factor for a set of channels at one harmonic index, valid from StartDate up to but
        ''' not including EndDate.
        ''' </summary>
        Public Class ScaleRecord
            Public StartDate As Date
            Public EndDate As Date
            Public Channels As Integer()
            Public Harmonic As Integer
            Public Format As String
            Public Scale As Double
        End Class

        Public ReadOnly Property Author As String Implements ISampleScaler.Author
            Get
                Return "Garvimex Concepts, Inc."
            End Get
        End Property

        Public ReadOnly Property ComponentName As String Implements ISampleScaler.ComponentName
            Get
                Return "SampleScaler"
            End Get
        End Property

        Public ReadOnly Property Description As String Implements ISampleScaler.Description
            Get
                Return "Site Property Datalog Sample Scaler"
            End Get
        End Property

        Public ReadOnly Property DisplayName As String Implements ISampleScaler.DisplayName
            Get
                Return "Site Property Datalog Sample Scaler"
            End Get
        End Property

        Public ReadOnly Property IsLicensed As Boolean Implements ISampleScaler.IsLicensed
            Get
                Return True
            End Get
        End Property

        Public Property LicenseDetails As String Implements ISampleScaler.LicenseDetails
            Get
                Return ""
            End Get
            Set(value As String)

            End Set
        End Property

        Public ReadOnly Property Version As String Implements ISampleScaler.Version
            Get
                Return System.Reflection.Assembly.GetAssembly(GetType(SampleScaler)).GetName.Version.ToString
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Function Initalize(conn As PQView3Connection, siteID As Integer) As Boolean Implements ISampleScaler.Initalize
            Try
                ' The list is replaced before any check, so an early False return leaves it empty.
                ' Scale then finds no record and returns True with the samples unchanged.
                m_Scales = New List(Of ScaleRecord)

                If conn Is Nothing OrElse siteID <= 0 Then Return False
                Dim count As Integer
                Dim formatIds As Integer() = Nothing
                Dim formats As String() = Nothing
                Dim ids As Integer() = Nothing
                Dim keys As String() = Nothing
                Dim startTimes As Date() = Nothing
                Dim endTimes As Date() = Nothing
                Dim scales As Double() = Nothing
                Dim descriptions As String() = Nothing
                Dim notes As Object() = Nothing
                ' After this call, startTimes, endTimes, descriptions and notes are read by the
                ' same index i, for count rows.
                conn.GetTablePropertyValues(TableProperty.TablePropertySite, siteID, m_ScalePropertyName, _
                                            count, formatIds, formats, ids, keys, startTimes, endTimes, scales, descriptions, notes, Nothing)

                If count <= 0 Then Return False
                Dim channels As New List(Of Integer)
                Dim note As String
                For i As Integer = 0 To count - 1
                    If notes(i) Is Nothing OrElse IsDBNull(notes(i)) Then
                        note = ""
                    Else
                        ' Notes are decoded as UTF-16 bytes. Carriage returns are dropped so that
                        ' CRLF line ends split on the line feed alone.
                        note = System.Text.Encoding.Unicode.GetString(notes(i)).Replace(vbCr, "")
                    End If
                    ' The longer text wins, so a description longer than the decoded note replaces
                    ' it.
                    If descriptions(i) IsNot Nothing AndAlso descriptions(i).Length > note.Length Then note = descriptions(i)

                    ' Entries are separated by &, ; or a line feed, and each has the form
                    ' channels,factor0,factor1,... with the channels joined by |. For example,
                    ' "1|2|3,1.5,2" yields records for channels 1, 2 and 3 with factor 1.5 at
                    ' harmonic 0 and factor 2 at harmonic 1.
                    For Each scaleInfo As String In note.Split(New String() {"&", ";", vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        Dim parts As String() = scaleInfo.Split(",")
                        ' Entries without a comma, or without any parsable channel, are skipped.
                        If parts.Count >= 2 Then
                            Dim values As String() = parts(0).Split("|")
                            channels.Clear()
                            For Each value As String In values
                                Dim channel As Integer
                                If Integer.TryParse(value, channel) Then channels.Add(channel)
                            Next
                            If channels.Count >= 1 Then
                                channels = channels.Distinct.ToList
                                For j As Integer = 0 To parts.Count - 2
                                    Dim scale As Double = 1.0
                                    ' Parsing uses the invariant culture, so the decimal separator
                                    ' is a dot. A factor that fails to parse leaves 0, which, like
                                    ' any non-positive value, becomes 1.0.
                                    Double.TryParse(parts(j + 1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, scale)
                                    If scale <= 0.0 Then scale = 1.0
                                    ' ToArray gives each record its own copy, since channels is
                                    ' cleared and rebuilt for the next entry.
                                    m_Scales.Add(New ScaleRecord With {.Channels = channels.ToArray, .Format = "", .StartDate = startTimes(i), _
                                                                       .EndDate = endTimes(i), .Harmonic = j, .Scale = scale})
                                Next
                            End If
                        End If
                    Next
                Next
                Log.Debug("SampleScaler", m_Scales.Count.ToString & " Datalog Harmonic Sample Scales loaded")
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns False for a missing or empty sample list, an unloaded scaler or an exception.
        ''' Otherwise it returns True, including when no record matches.
        ''' </summary>
        Public Function Scale(Channel As Integer, format As String, harmonic As Integer, samples As List(Of Sample)) As Boolean Implements ISampleScaler.Scale
            Try
                If m_Scales Is Nothing OrElse samples Is Nothing OrElse samples.Count < 1 Then Return False
                ' Negative harmonic values map to 0, which selects the first factor of an entry.
                If harmonic <= 0 Then harmonic = 0

                Dim record As SampleScaler.ScaleRecord
                ' The record is chosen from the first sample's time alone, and the first match in
                ' load order wins. Its factor is then applied to every sample in the list, even to
                ' samples past EndDate.
                record = m_Scales.Where(Function(x) x.Channels.Contains(Channel) AndAlso x.Harmonic = harmonic AndAlso x.StartDate <= samples(0).T AndAlso x.EndDate > samples(0).T).FirstOrDefault
                If record Is Nothing Then Return True
                Dim factor As Double = record.Scale
                Dim s As Sample
                For i As Integer = 0 To samples.Count - 1
                    s = samples(i)
                    ' Sample is a structure, so each element is replaced with a new value rather
                    ' than changed through the list indexer.
                    samples(i) = New Sample(s.T, s.S * factor)
                Next

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


    End Class


End Namespace
