' Offers a VB6-style recordset over an in-memory DataTable. The constructor builds
' provider-specific adapter, command and command-builder objects from the supplied types, then
' fills the table once. A cursor index drives the Move methods, BOF, EOF and both Fields indexers.
' AddNew and field writes change only the in-memory table until Update sends them through the
' adapter. Failures are recorded in ErrNo and ErrMessage instead of being thrown, and Close or
' Dispose releases the ADO.NET objects.
Imports System.Data.Common.DbCommand
Imports System.Data.Common.DbDataAdapter
Imports System.Data.Common.DbCommandBuilder

Public Class PQRecordset 'This class has Used the Compalibility of VB6 Recordset in order to support the Requested Core Library Functions
    Implements IDisposable

    Private dt As DataTable
    Private da As Common.DbDataAdapter
    Private cb As Common.DbCommandBuilder

    ''' <summary>
    ''' Inside a Catch, VB fills Err from the caught exception, so Err.Number supplies the code
    ''' stored here.
    ''' </summary>
    Public ErrNo As Long = 0
    Public ErrMessage As String = ""

    Private _trim As String

    'this is a constructor Region for the Class
#Region " Constructor "
    ''' <summary>
    ''' The adapter type needs a parameterless constructor, the command type a (String, connection)
    ''' constructor, and the builder type an (adapter) constructor, or Activator throws and the
    ''' error is recorded. With a Nothing or unopened connection the method returns early without
    ''' setting ErrNo, leaving dt as Nothing, so RecordCount is 0, BOF and EOF are True and Fields
    ''' returns Nothing.
    ''' </summary>
    Sub New(ByVal sqlText As String, ByVal conn As Common.DbConnection, ByVal DbCommandType As Type, ByVal DbAdapterType As Type, ByVal DbCommandBuilderType As Type, Optional ByVal TrimStrings As Boolean = False)
        _trim = TrimStrings

        Try

            If conn Is Nothing Then
                Exit Sub
            End If
            If conn.State <> ConnectionState.Open Then
                Exit Sub
            End If
            dt = New DataTable()
            da = Activator.CreateInstance(DbAdapterType)
            da.SelectCommand = Activator.CreateInstance(DbCommandType, New Object() {sqlText, conn})
            ' The builder is bound to the adapter before any Update so it can derive write
            ' commands from the SelectCommand.
            cb = Activator.CreateInstance(DbCommandBuilderType, New Object() {da})
            da.Fill(dt)

            If _trim Then
                Dim row As DataRow
                For Each row In dt.Rows
                    row.BeginEdit()
                    Dim i As Integer
                    For i = 0 To dt.Columns.Count - 1
                        ' DBNull cells have type DBNull, so only actual strings are trimmed.
                        If row.Item(i).GetType Is GetType(String) Then
                            row.Item(i) = row.Item(i).ToString.Trim
                        End If
                    Next i
                    row.EndEdit()
                Next
                ' AcceptChanges marks the trimmed values as original, so a later Update does not
                ' count the trimming as edits to write back.
                dt.AcceptChanges()
            End If
            ' loc ranges from -1 to Rows.Count. -1 means before the first row, which is BOF, and
            ' Rows.Count means past the last row, which is EOF.
            loc = 0

        Catch ex As Exception
            PQView.Core.Logger.Log.[Error]("PQRecordset.ctor", ex.Message)
            ErrMessage = ex.Message
            ErrNo = Err.Number
        End Try
    End Sub

#End Region

    Public Sub Close()
        On Error Resume Next
        If Not (da Is Nothing) Then
            If Not (da.SelectCommand Is Nothing) Then
                da.SelectCommand.Dispose()
            End If
            If Not (da.UpdateCommand Is Nothing) Then
                da.UpdateCommand.Dispose()
            End If
            If Not (da.InsertCommand Is Nothing) Then
                da.InsertCommand.Dispose()
            End If
            da.Dispose()
        End If
        If Not (cb Is Nothing) Then
            cb.Dispose()
        End If
        If Not (dt Is Nothing) Then
            dt.Dispose()
        End If

    End Sub

    Public Sub Edit()
    End Sub
    Public Sub Update()
        If Not da Is Nothing Then
            Try
                ErrMessage = ""
                ' GetUpdateCommand needs the SELECT to return a key or unique column; otherwise it
                ' throws and the message lands in ErrMessage. A builder bound to the adapter also
                ' supplies insert and delete commands when Update needs them.
                da.UpdateCommand = cb.GetUpdateCommand
                da.Update(dt)
            Catch ex As Exception
                ErrMessage = ex.Message
                ErrNo = Err.Number
            End Try
        End If
    End Sub

    Public ReadOnly Property RecordCount() As Integer
        Get
            If Not dt Is Nothing Then
                Return dt.Rows.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' This is the cursor shared by the Move methods, BOF, EOF and Fields. AddNew does not move it.
    ''' </summary>
    Dim loc As Integer

    Public Sub MoveNext()
        If Not dt Is Nothing Then
            ' The cursor stops at Rows.Count, so calling MoveNext again at EOF leaves EOF True.
            If loc < dt.Rows.Count Then
                loc += 1
            End If
        End If
    End Sub

    Public Sub MovePrevious()
        If Not dt Is Nothing Then
            ' loc stops at -1, which is before the first row and makes BOF true.
            If loc >= 0 Then
                loc -= 1
            End If
        End If
    End Sub

    Public Sub MoveFirst()
        If Not dt Is Nothing Then
            ' On an empty table the cursor is left where it was.
            If dt.Rows.Count > 0 Then
                loc = 0
            End If
        End If
    End Sub

    Public Sub MoveLast()
        If Not dt Is Nothing Then
            If 0 < dt.Rows.Count Then
                loc = dt.Rows.Count - 1
            End If
        End If
    End Sub

    Public Sub AddNew()
        If Not dt Is Nothing Then
            ' The new row goes at the end in Added state and is written only by Update. To fill it
            ' through Fields, call MoveLast first.
            dt.Rows.Add()
        End If
    End Sub

    Public Sub AddNew(ByVal ParamArray params() As Object)
        If Not dt Is Nothing Then
            ' Values are matched to columns by position.
            dt.Rows.Add(params)
        End If
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            If dt Is Nothing Then
                Return True
            ElseIf (dt.Rows.Count = 0 Or loc >= dt.Rows.Count) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            If dt Is Nothing Then
                Return True
            ElseIf (dt.Rows.Count = 0 Or loc < 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Get returns Nothing for a missing table, a cursor off the rows, an unknown column or DBNull,
    ''' so these cases cannot be told apart. Set ignores the same cases silently. Column names are
    ''' matched case-insensitively by DataColumnCollection.
    ''' </summary>
    Public Default Property Fields(ByVal index As String) As Object
        Get
            If dt Is Nothing Then
                Return Nothing
            End If
            If loc < 0 Or loc >= dt.Rows.Count Then
                Return Nothing
            End If
            If Not dt.Columns.Contains(index) Then
                Return Nothing
            End If
            If IsDBNull(dt.Rows(loc)(index)) Then
                Return Nothing
            Else
                Return dt.Rows(loc)(index)
            End If
        End Get
        Set(ByVal Value As Object)
            If Not dt Is Nothing Then
                If Not (loc < 0 Or loc >= dt.Rows.Count) Then
                    If dt.Columns.Contains(index) Then
                        dt.Rows(loc)(index) = Value
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The integer indexers follow the same rules as the name indexers, but use the column's
    ''' ordinal position instead of its name.
    ''' </summary>
    Public Default Property Fields(ByVal index As Integer) As Object
        Get
            If dt Is Nothing Then
                Return Nothing
            End If
            If loc < 0 Or loc >= dt.Rows.Count Then
                Return Nothing
            End If
            If dt.Columns.Count <= index Then
                Return Nothing
            End If
            If IsDBNull(dt.Rows(loc)(index)) Then
                Return Nothing
            Else
                Return dt.Rows(loc)(index)
            End If
        End Get
        Set(ByVal Value As Object)
            If Not dt Is Nothing Then
                If Not (loc < 0 Or loc >= dt.Rows.Count) Then
                    If dt.Columns.Count > index Then
                        dt.Rows(loc)(index) = Value
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when there is no table or no rows, because BOF and EOF cannot both hold while
    ''' there are rows.
    ''' </summary>
    Public ReadOnly Property Empty() As Boolean
        Get
            Empty = BOF And EOF
        End Get
    End Property

    ''' <summary>
    ''' Dispose does the same work as Close, and On Error Resume Next keeps it from raising.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        On Error Resume Next
        Close()
    End Sub
End Class
