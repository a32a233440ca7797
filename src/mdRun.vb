' Applies a one-off update to the configured database, using initSettings and getConnectionString
' from the Connection module. Main calls only RunSQL. GetSerialName separately reads a machine
' print key. RunSQL shows any failure in a message box instead of passing it on.
Imports System.Data.SqlClient
Module mdRun

    Public ServerAddress As String
    Public UserID As String
    Public Password As String
    Public Database As String
    Public IntegratedSecurity As Boolean
    Private m_stationID As String
    Const FileName As String = "connection.dat"
    Const HASH = "YOUR_DECRYPTION_KEY"

    Sub Main()
        RunSQL()
    End Sub

    ''' <summary>
    ''' Returns the printkey of one machine row, or "" when the table is empty or the value is NULL.
    ''' "top 1" without ORDER BY leaves it unspecified which row is read.
    ''' </summary>
    Function GetSerialName() As String
        'check if there is already XE printkey
        initSettings()
        Dim m_connectionString As String
        m_connectionString = getConnectionString()
        Dim printkey As String
        Dim cnSourceForString As SqlConnection = New SqlConnection(m_connectionString)
        Dim cmdSource As SqlCommand
        Using cnSourceForString
            cnSourceForString.Open()

            'setup search here
            cmdSource = New SqlCommand("select top 1 printkey FROM machine", cnSourceForString)
            Dim drSource As SqlDataReader = cmdSource.ExecuteReader
            If drSource.HasRows Then
                drSource.Read()
                printkey = IIf(IsDBNull(drSource("printkey")), "", drSource("printkey"))
            Else
                printkey = ""
            End If
            drSource.Close()
            Console.WriteLine(printkey)
            Return printkey
        End Using

    End Function

    Sub RunSQL()
        'a sql script
        Try
            initSettings()
            Dim m_connectionString As String
            m_connectionString = getConnectionString()
            Dim m_strSQL As String
            Dim cn As SqlConnection = New SqlConnection(m_connectionString)

            Using cn
                cn.Open()

                Dim returnedValue As Integer

                ' Sets the value stored under key cf_FTPAddress. ExecuteNonQuery returns the
                ' number of rows matched, which is zero when the key is absent.
                m_strSQL = "update [miscDict] set [keyvalue]='data.carfax.com' where [key]='cf_FTPAddress'"
                Dim command As SqlCommand = New SqlCommand(m_strSQL, cn)
                returnedValue = command.ExecuteNonQuery

                cn.Close()
            End Using

        Catch ex As Exception
            ' Errors from reading or parsing the settings file also end up here, because
            ' initSettings rethrows them.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "RunSQL patch failed!")
        End Try


    End Sub

End Module
