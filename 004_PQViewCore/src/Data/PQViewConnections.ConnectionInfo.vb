Option Explicit On
Option Strict On

Imports PQView.Core.VBUtils
Imports System.Runtime.Serialization
Imports PQView.Structures

Namespace Data

Partial Public Class PQViewConnections
    Implements IDisposable

    Public Enum UseExtendedSiteName
        Never
        Always
        MultipleConnecions
    End Enum

    'A connection has been created
    Public Delegate Sub ConnectionCreatedEventHandler(ByVal conn As IPQViewConnection)

    'Connection established
    Public Delegate Sub ConnectionEstablishedEventHandler(ByVal connID As Integer)

End Class

''' <summary>Provide all these resources for every connection</summary>
<Serializable(), DataContract()>
Public Class PQViewConnectionInfo

    ''' <summary>
    ''' Only members marked DataMember are serialized, so any new property needs the attribute to
    ''' survive a round trip.
    ''' </summary>
    <DataMember()>
    Public Property Version() As Integer
    <DataMember()>
    Public Property Description() As String
    <DataMember()>
    Public Property SourceCount() As Integer
    <DataMember()>
    Public Property SiteCount() As Integer
    <DataMember()>
    Public Property WhenStart() As Date
    <DataMember()>
    Public Property WhenFinish() As Date
    <DataMember()>
    Public Property EventCount() As Integer
    <DataMember()>
    Public Property EventWhenStart() As Date
    <DataMember()>
    Public Property EventWhenEnd() As Date
    <DataMember()>
    Public Property SteadyStateCount() As Integer
    <DataMember()>
    Public Property SteadyStateWhenStart() As Date
    <DataMember()>
    Public Property SteadyStateWhenEnd() As Date

End Class

''' <summary>
''' These helpers share one rule. Each value runs from just after its key to the next semicolon or
''' the end of the string, and only the first occurrence of a key is used.
''' </summary>
Public Class ODBC
    ''' <summary>
    ''' Parse out the database ID from the Database Specification String.</summary>
    ''' <remarks>There are many ODBC compliant databases (SQL Server, Access, Oracle...)
    ''' This class handles connections to them.  By definition ODBC connections have the following
    ''' specification string:
    ''' "ODBC;DSN=Accounts;UID=User;PWD=Secret;".
    ''' This specification is defined as;
    ''' ODBC data source name; identification string; unique ID; password.</remarks>
    Public Shared Function GetDSNName(ByVal Specification As String) As String
        Dim DSNName As String = Nothing
        DSNName = Nothing

        ' The key is matched case-insensitively. A missing key returns Nothing, and a last value
        ' with no trailing semicolon runs to the end of the string.
        Dim Index As Integer = InStr(1, Specification, "DSN=", CompareMethod.Text)
        If Index > 0 Then
            Dim SemiColon As Integer = InStr(Index, Specification, ";", CompareMethod.Text)
            If (SemiColon = 0) Then SemiColon = Len(Specification) + 1
            If (Index > 0) And (SemiColon > 0) Then
                ' The length of "PWD=" equals that of "DSN=", so the value is cut correctly. For
                ' example, "ODBC;DSN=Accounts;UID=User;" gives Index 6 and SemiColon 18, so
                ' Mid(spec, 10, 8) returns "Accounts".
                DSNName = Mid(Specification, Index + Len("DSN="), SemiColon - Index - Len("PWD="))
            End If
        End If
        Return DSNName
    End Function

    ''' <summary>
    ''' Parse out the server ID from the Database Specification String.</summary>
    ''' <remarks>There are many ODBC compliant databases (SQL Server, Access, Oracle...)
    ''' This class handles connections to them.  By definition ODBC connections have the following
    ''' specification string:
    ''' "ODBC;DSN=Accounts;UID=User;PWD=Secret;".
    ''' This specification is defined as;
    ''' ODBC data source name; identification string; unique ID; password.</remarks>
    Public Shared Function GetServerName(ByVal Specification As String) As String
        Dim ServerName As String = Nothing
        ServerName = Nothing

        ' The presence check is case-sensitive but the search below is not. "Data Source=" is
        ' renamed only when "SERVER=" in capitals is absent.
        If InStr(Specification, "SERVER=", CompareMethod.Binary) = 0 And InStr(Specification, "Data Source=", CompareMethod.Binary) > 0 Then
            Specification = Replace(Specification, "Data Source=", "SERVER=", 1, -1, CompareMethod.Binary)
        End If

        Dim Index As Integer = InStr(1, Specification, "SERVER=", CompareMethod.Text)
        If Index > 0 Then
            Dim SemiColon As Integer = InStr(Index, Specification, ";", CompareMethod.Text)
            If (SemiColon = 0) Then SemiColon = Len(Specification) + 1
            If (Index > 0) And (SemiColon > 0) Then
                ServerName = Mid(Specification, Index + Len("SERVER="), SemiColon - Index - Len("SERVER="))
            End If
        End If
        Return ServerName
    End Function

    ''' <summary>
    ''' Parse out the database ID from the Database Specification String.</summary>
    ''' <remarks>There are many ODBC compliant databases (SQL Server, Access, Oracle...)
    ''' This class handles connections to them.  By definition ODBC connections have the following
    ''' specification string:
    ''' "ODBC;DSN=Accounts;UID=User;PWD=Secret;".
    ''' This specification is defined as;
    ''' ODBC data source name; identification string; unique ID; password.</remarks>
    Public Shared Function GetDatabaseName(ByVal Specification As String) As String
        Dim DatabaseName As String = Nothing
        DatabaseName = Nothing

        ' "Initial Catalog=" is folded into "DATABASE=" so that OLE DB style strings parse the
        ' same way as ODBC ones.
        Specification = Replace(Specification, "Initial Catalog=", "DATABASE=", 1, -1, CompareMethod.Binary)
        Dim Index As Integer = InStr(1, Specification, "DATABASE=", CompareMethod.Text)
        If Index > 0 Then
            Dim SemiColon As Integer = InStr(Index, Specification, ";", CompareMethod.Text)
            If (SemiColon = 0) Then SemiColon = Len(Specification) + 1
            If (Index > 0) And (SemiColon > 0) Then
                DatabaseName = Mid(Specification, Index + Len("DATABASE="), SemiColon - Index - Len("DATABASE="))
            End If
        End If
        Return DatabaseName
    End Function

    ''' <summary>
    ''' Parse out the user ID from the Database Specification String.</summary>
    ''' <remarks>There are many ODBC compliant databases (SQL Server, Access, Oracle...)
    ''' This class handles connections to them.  By definition ODBC connections have the following
    ''' specification string:
    ''' "ODBC=PQDatabase{PQDatabase};UID=NewUserID;PWD=NewPassword
    ''' This specification is defined as;
    ''' ODBC data source name; identification string; unique ID; password.</remarks>
    Public Shared Function GetUserID(ByVal Specification As String) As String
        Dim UserID As String = Nothing
        UserID = Nothing

        ' Only the exact spelling "User ID=" is folded into "UID=", because the replace is
        ' case-sensitive.
        Specification = Replace(Specification, "User ID=", "UID=", 1, -1, CompareMethod.Binary)
        Dim Index As Integer = InStr(1, Specification, "UID=", CompareMethod.Text)
        If Index > 0 Then
            Dim SemiColon As Integer = InStr(Index, Specification, ";", CompareMethod.Text)
            If (SemiColon = 0) Then SemiColon = Len(Specification) + 1
            If (Index > 0) And (SemiColon > 0) Then
                UserID = Mid(Specification, Index + Len("UID="), SemiColon - Index - Len("UID="))
            End If
        End If
        Return UserID
    End Function

    ''' <summary>
    ''' Parse out the password from the Database Specification String.</summary>
    ''' <remarks>There are many ODBC compliant databases (SQL Server, Access, Oracle...)
    ''' This class handles connections to them.  By definition ODBC connections have the following
    ''' specification string:
    ''' "ODBC=PQDatabase{PQDatabase};UID=NewUserID;PWD=NewPassword
    ''' This specification is defined as;
    ''' ODBC data source name; identification string; unique ID; password.</remarks>
    Public Shared Function GetPassword(ByVal Specification As String) As String
        Dim Password As String = Nothing
        Password = Nothing

        ' Only the exact spelling "Password=" is folded into "PWD=". The value is returned as
        ' stored, without decoding.
        Specification = Replace(Specification, "Password=", "PWD=", 1, -1, CompareMethod.Binary)
        Dim Index As Integer = InStr(1, Specification, "PWD=", CompareMethod.Text)
        If Index > 0 Then
            Dim SemiColon As Integer = InStr(Index, Specification, ";", CompareMethod.Text)
            If (SemiColon = 0) Then SemiColon = Len(Specification) + 1
            If (Index > 0) And (SemiColon > 0) Then
                Password = Mid(Specification, Index + Len("PWD="), SemiColon - Index - Len("PWD="))
            End If
        End If
        Return Password
    End Function

    ''' <summary>
    ''' An ODBC specification shows as "ODBC=" plus the DSN when one is given, otherwise as
    ''' "server.database". Anything else is treated as a file path and shows only its file name.
    ''' </summary>
    Public Shared Function GetFormatDB3(Specification3 As String) As String
        Dim l_FormatDB3 As String = Nothing

        If Left(Specification3, 5) = "ODBC;" Then
            Dim l_DSNName As String = GetDSNName(Specification3)
            If Len(l_DSNName) > 0 Then
                l_FormatDB3 = "ODBC=" & l_DSNName
            Else
                Dim l_Server3 As String = GetServerName(Specification3)
                Dim l_DBName As String = GetDatabaseName(Specification3)
                ' A missing server or database comes back as Nothing and concatenates as empty, so
                ' "." alone means neither was found.
                l_FormatDB3 = l_Server3 & "." & l_DBName
            End If
        Else
            l_FormatDB3 = System.IO.Path.GetFileName(Specification3)
        End If

        Return l_FormatDB3


    End Function

    ''' <summary>
    ''' The Jet test matches only this exact casing of "Microsoft.Jet.OLEDB". Every other string is
    ''' shown as "server.database".
    ''' </summary>
    Public Shared Function GetFormatDB4(Specification4 As String) As String
        Dim l_FormatDB4 As String = Nothing

        If InStr(Specification4, "Microsoft.Jet.OLEDB") = 0 Then
            Dim l_Server4 As String = GetServerName(Specification4)
            Dim l_DBName As String = GetDatabaseName(Specification4)
            l_FormatDB4 = l_Server4 & "." & l_DBName
        Else
            ' This takes the text after the last path separator, so
            ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\x\pq.mdb;" yields "pq.mdb;".
            l_FormatDB4 = System.IO.Path.GetFileName(Specification4)
        End If

        Return l_FormatDB4


    End Function


    ''' <summary>This is a helper method for the user interface.</summary>
    Public Shared Function GetConnectionString(ByVal Specification As String) As String

        Dim ConnString As String = Nothing

        If Len(Specification) > 0 Then
            If Left(Specification, 5) = "ODBC;" Then
                Dim l_Server As String = GetServerName(Specification)
                Dim l_Database As String = GetDatabaseName(Specification)
                Dim l_User As String = GetUserID(Specification)
                Dim l_Pass As String = GetPassword(Specification)
                ' A "tcp:" server is given the SQLNCLI11 OLE DB provider form, with the
                ' credentials passed as they are, even when empty.
                If InStr(1, l_Server, "tcp:", CompareMethod.Text) > 0 Then
                    ConnString = "Provider=SQLNCLI11;Password=" & l_Pass & ";User ID=" & l_User & ";Initial Catalog=" & l_Database & ";Data Source=" & l_Server & ";"
                Else
                    If Len(l_Server) = 0 Then l_Server = "(local)"  'This should access the anywhere instance running on this machine
                    ' Integrated Security is used only when both the user and the password are
                    ' empty. If either one is set, both are written out.
                    If Len(l_User) = 0 And Len(l_Pass) = 0 Then
                        ConnString = "Server=" & l_Server & ";Database=" & l_Database & ";Integrated Security=SSPI;"
                    Else
                        ConnString = "Server=" & l_Server & ";Database=" & l_Database & ";UID=" & l_User & ";PWD=" & l_Pass & ";"
                    End If
                End If
            Else
                ' Any specification that does not start with "ODBC;" is taken as a Jet database
                ' file path.
                ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Specification + ";"
            End If
        End If

        Return ConnString

    End Function


End Class

End Namespace
