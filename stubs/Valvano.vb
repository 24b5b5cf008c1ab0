' Stand-in for the Valvano library: messages, the .e00 archive, the database helpers over the
' OleDb stand-in, paths and the binding list that looks items up by a property.

Namespace Valvano

    ''' <summary>
    ''' Reports messages on standard error, after MsgTitle. No dialog is shown, so no run waits on a
    ''' click.
    ''' </summary>
    Public Class EcMsg

        Public Property MsgTitle As String = ""

        ''' <summary>
        ''' Writes a non-empty text; an empty one writes nothing.
        ''' </summary>
        Public Sub Message( _
                        ByVal vstrText As String, _
                        Optional ByVal vstrIcon As String = "", _
                        Optional ByVal vstrExtra As String = "")

            If Not String.IsNullOrEmpty(vstrText) Then
                Console.Error.WriteLine(MsgTitle & ": " & vstrText)
            End If

        End Sub

        ''' <summary>
        ''' Reports the error of vobjErr raised in vstrProcedure and answers True (Resume Next).
        ''' </summary>
        Public Function ErrNext(ByVal vobjErr As ErrObject, ByVal vstrProcedure As String) As Boolean

            Message("Errore " & vobjErr.Number & " in " & vstrProcedure & ": " & vobjErr.Description, "x")
            Return True

        End Function

    End Class

    Public Module EcBase

        ''' <summary>
        ''' Extracts the zip archive vstrArchive into vstrFolder, overwriting. Returns 0, or the error
        ''' number when the archive can't be read.
        ''' </summary>
        Public Function Unzip(ByVal vstrArchive As String, ByVal vstrFolder As String) As Long

            Try
                Using lzipArchive As ZipArchive = ZipFile.OpenRead(vstrArchive)
                    For Each lzipEntry As ZipArchiveEntry In lzipArchive.Entries
                        Dim lstrPathName As String = Path.Combine(vstrFolder, lzipEntry.FullName)
                        Directory.CreateDirectory(Path.GetDirectoryName(lstrPathName))
                        If lzipEntry.Name <> "" Then
                            lzipEntry.ExtractToFile(lstrPathName, True)
                        End If
                    Next
                End Using
                Return 0
            Catch ex As Exception
                Return Err.Number
            End Try

        End Function

    End Module

    Public Module EcDataObj

        Public Enum eDataErr
            NoErr = 0
            ErrOpen = 1
        End Enum

        ''' <summary>
        ''' Opens the database file vstrPathName in rconDb. A missing file does not open: the result
        ''' is ErrOpen with the reason in rstrMsg.
        ''' </summary>
        Public Function EcDatabase( _
                        ByRef rconDb As OleDbConnection, _
                        ByVal vstrPathName As String, _
                        Optional ByVal vstrUser As String = "", _
                        Optional ByVal vstrPassword As String = "", _
                        Optional ByRef rstrMsg As String = "" _
                        ) As eDataErr

            Try
                rconDb.mconSqlite = New SqliteConnection("Data Source=" & vstrPathName & ";FailIfMissing=True")
                rconDb.mconSqlite.Open()
                rstrMsg = ""
                Return eDataErr.NoErr
            Catch ex As Exception
                rstrMsg = ex.Message
                Return eDataErr.ErrOpen
            End Try

        End Function

        ''' <summary>
        ''' Runs one statement. Returns "" or the error text.
        ''' </summary>
        Public Function EcSqlExec(ByVal vconDb As OleDbConnection, ByVal vstrSql As String) As String

            Try
                Using lcmdSql As New SqliteCommand(vstrSql, vconDb.mconSqlite)
                    lcmdSql.ExecuteNonQuery()
                End Using
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try

        End Function

        ''' <summary>
        ''' Writes vobjValue as an SQL literal of the type veType: quoted text with doubled quotes,
        ''' numbers in the invariant culture, NULL for Nothing and DBNull.
        ''' </summary>
        Public Function SqlFormatField(ByVal vobjValue As Object, ByVal veType As VariantType) As String

            If vobjValue Is Nothing OrElse IsDBNull(vobjValue) Then
                Return "NULL"
            End If

            Select Case veType
                Case VariantType.String
                    Return "'" & CStr(vobjValue).Replace("'", "''") & "'"
                Case VariantType.Single
                    Return CSng(vobjValue).ToString(CultureInfo.InvariantCulture)
                Case VariantType.Double
                    Return CDbl(vobjValue).ToString(CultureInfo.InvariantCulture)
                Case Else
                    Return CLng(vobjValue).ToString(CultureInfo.InvariantCulture)
            End Select

        End Function

        ''' <summary>
        ''' Opens a forward-only reader on vstrSql in rrdrData. ErrOpen, with the reason in rstrMsg,
        ''' when the query fails.
        ''' </summary>
        Public Function EcForwardOnly( _
                        ByRef rrdrData As OleDbDataReader, _
                        ByVal vstrSql As String, _
                        ByVal vconDb As OleDbConnection, _
                        ByRef rstrMsg As String _
                        ) As eDataErr

            Try
                Dim lrdrSqlite As SqliteDataReader = New SqliteCommand(vstrSql, vconDb.mconSqlite).ExecuteReader()
                rrdrData = New OleDbDataReader() With {.mrdrSqlite = lrdrSqlite}
                rstrMsg = ""
                Return eDataErr.NoErr
            Catch ex As Exception
                rstrMsg = ex.Message
                Return eDataErr.ErrOpen
            End Try

        End Function

        ''' <summary>
        ''' Closes a connection or a reader; Nothing is allowed.
        ''' </summary>
        Public Sub EcObjClose(ByVal vobjData As Object)

            If TypeOf vobjData Is OleDbDataReader Then
                DirectCast(vobjData, OleDbDataReader).mrdrSqlite.Close()
            ElseIf TypeOf vobjData Is OleDbConnection AndAlso Not DirectCast(vobjData, OleDbConnection).mconSqlite Is Nothing Then
                DirectCast(vobjData, OleDbConnection).mconSqlite.Close()
            End If

        End Sub

    End Module

    Public Module EcSystem

        ''' <summary>
        ''' Adds the platform's path separator when vstrPath lacks it.
        ''' </summary>
        Public Function AddSlash(ByVal vstrPath As String) As String

            If vstrPath.EndsWith(Path.DirectorySeparatorChar) Then
                Return vstrPath
            End If
            Return vstrPath & Path.DirectorySeparatorChar

        End Function

        ''' <summary>
        ''' Deletes the folder and all it holds.
        ''' </summary>
        Public Sub DirKill(ByVal vstrFolder As String)
            Directory.Delete(vstrFolder, True)
        End Sub

    End Module

    ''' <summary>
    ''' A binding list that finds the first item whose named property equals a value.
    ''' </summary>
    Public Class EcBindingList(Of T)
        Inherits System.ComponentModel.BindingList(Of T)

        ''' <summary>
        ''' The first item whose property vstrProperty equals vobjValue, else Nothing.
        ''' </summary>
        Public Function GetItem(ByVal vstrProperty As String, ByVal vobjValue As Object) As T

            For Each lobjItem As T In Me
                If CallByName(lobjItem, vstrProperty, CallType.Get) = vobjValue Then
                    Return lobjItem
                End If
            Next
            Return Nothing

        End Function

    End Class

End Namespace
