' Loads database connection settings from a file beside the executable and builds SQL Server
' connection strings from them. initSettings or initSettingsTest must run first: it reads the file
' through getConnectionFileContents, passes the text through tryDecrypt, and fills the public
' fields that every connection-string function then reads. The functions differ only in which
' database they name, and the fixed-name ones ignore the Database field. Before a settings call
' succeeds, the fields are Nothing and the strings get empty values.
Option Explicit On

Imports System.IO

Module Connection
    Public ServerAddress As String
    Public UserID As String
    Public Password As String
    Public Database As String
    Public IntegratedSecurity As Boolean
    Private m_stationID As String
    ''' <summary>
    ''' Resolved against the application base directory, not the current working directory.
    ''' </summary>
    Const FileName As String = "connection.dat"
    Const HASH = "YOUR_DECRYPTION_KEY"

    Public Sub initSettings()
        Try

            Dim paramsContent As String = getConnectionFileContents()
            ' The text is split on semicolons into six "label:value" parts in fixed order: server,
            ' user, password, database, integrated-security flag, station. No value may contain a
            ' semicolon, and fewer than six parts makes the indexing below throw.
            Dim paramL() As String = Split(tryDecrypt(paramsContent), ";")
            ' Only the text after the first colon is kept: for "A:db01", InStr gives 2 and Mid
            ' starts at 3, giving "db01". A part with no colon gives InStr 0, so the whole part is
            ' kept.
            ServerAddress = Mid(paramL(0), InStr(paramL(0), ":") + 1)
            UserID = Mid(paramL(1), InStr(paramL(1), ":") + 1)
            Password = Mid(paramL(2), InStr(paramL(2), ":") + 1)
            Database = Mid(paramL(3), InStr(paramL(3), ":") + 1)
            ' This is an exact, case-sensitive comparison. "True" selects Windows authentication,
            ' while "true" or any other text selects user and password.
            IntegratedSecurity = Mid(paramL(4), InStr(paramL(4), ":") + 1) = "True"
            m_stationID = Mid(paramL(5), InStr(paramL(5), ":") + 1)

        Catch ex As Exception
            ' Rethrows as a new error that carries the caught number and description, so callers
            ' do not see the original exception type.
            Err.Raise(Err.Number, , Err.Description)
        End Try
    End Sub

    Public Function getConnectionString() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & Database
        Dim myStr2 As String = "MultipleActiveResultSets=True;"

        ' With server db01, database Shop, user u and password p, this gives "SERVER=db01;
        ' DATABASE=Shop;User Id=u;Password=p;MultipleActiveResultSets=True;".
        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function

    Public Function getConnectionStringSource() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & "suptable"
        Dim myStr2 As String = "MultipleActiveResultSets=True;"

        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function

    Public Function getDALLANORTempConnectionStringSource() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & "DALLANORTemp"
        Dim myStr2 As String = "MultipleActiveResultSets=True;"

        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function

    Public Function getConnectionStringSourceLANKARREF() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & "LANKARREF"
        Dim myStr2 As String = "MultipleActiveResultSets=True;"

        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function


    Public Function getConnectionStringMaster() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & "master"
        ' The catalog is named twice, once here and once in myStr1, and both name master.
        Dim myStr2 As String = "MultipleActiveResultSets=True; Initial catalog=master; "

        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function

    Private Function getConnectionFileContents() As String
        ' Throws if the file is missing, and initSettings rethrows that error.
        Return File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + FileName)
    End Function

    ''' <summary>
    ''' Any failure returns the input unchanged, so a plain-text settings file is accepted as it is.
    ''' </summary>
    Private Function tryDecrypt(value As String) As String
        Try
            Dim objSecure As New LNSReqParam.clsMain()
            Return objSecure.DecryptParams(value, HASH)
        Catch ex As Exception
            'tried but failed to decrypt
            Return value
        End Try
    End Function
    ''' <summary>
    ''' Parses the file the same way as initSettings and fills the same fields.
    ''' </summary>
    Public Sub initSettingsTest()
        Try
            Dim paramsContent As String = getConnectionFileContents()
            Dim paramL() As String = Split(tryDecrypt(paramsContent), ";")
            ServerAddress = Mid(paramL(0), InStr(paramL(0), ":") + 1)
            UserID = Mid(paramL(1), InStr(paramL(1), ":") + 1)
            Password = Mid(paramL(2), InStr(paramL(2), ":") + 1)
            Database = Mid(paramL(3), InStr(paramL(3), ":") + 1)
            IntegratedSecurity = Mid(paramL(4), InStr(paramL(4), ":") + 1) = "True"
            m_stationID = Mid(paramL(5), InStr(paramL(5), ":") + 1)

        Catch ex As Exception
            Err.Raise(Err.Number, , Err.Description)
        End Try
    End Sub



    ''' <summary>
    ''' Builds the same string as getConnectionString from the same fields.
    ''' </summary>
    Public Function getConnectionStringTest() As String

        Dim myStr1 As String = "SERVER=" & ServerAddress & "; DATABASE=" & Database
        Dim myStr2 As String = "MultipleActiveResultSets=True;"

        Return myStr1 & IIf(IntegratedSecurity, ";Trusted_Connection=yes;", ";User Id=" & UserID & ";Password=" & Password & ";") & myStr2
    End Function


End Module
