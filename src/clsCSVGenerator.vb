Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports CsvHelper
Imports System.Text
Imports System.IO

''' <summary>
''' Writes every row of an OLE DB reader to a CSV file with all fields quoted. No header row is
''' written.
''' </summary>
Public Class clsCSVGenerator
    ''' <summary>
    ''' Set by the constructor; doProcess reads this reader to the end and closes it.
    ''' </summary>
    Dim dtSource As System.Data.OleDb.OleDbDataReader
    Dim csvFilePath As String
    Public Sub New(ByVal dtSourceData As System.Data.OleDb.OleDbDataReader, ByVal csvFileName As String)
        Try
            dtSource = dtSourceData
            csvFilePath = csvFileName
        Catch ex As Exception

        End Try
    End Sub

    Public Function doProcess() As Boolean

        Try

            ' File.CreateText replaces any existing file at the path.
            Using writer As TextWriter = File.CreateText(csvFilePath)
                Using csvWriter As New CsvWriter(writer)


                    csvWriter.Configuration.Delimiter = ","
                    DirectCast(csvWriter.Configuration, CsvHelper.Configuration.Configuration).Encoding = Encoding.UTF8
                    csvWriter.Configuration.QuoteAllFields = True

                    Using dtSource
                        Do While dtSource.Read()

                            For i As Integer = 0 To dtSource.FieldCount - 1

                                ' Binary columns are detected by the runtime type of the value. A
                                ' NULL is DBNull, so it falls through to the else branch.
                                If dtSource.GetValue(i).GetType.Name = "Byte[]" Then

                                    Dim iColumnIndex As Integer = dtSource.GetOrdinal(dtSource.GetName(i))
                                    ' GetBytes with a Nothing buffer returns the total length, and
                                    ' the second call then fills an array of exactly that size.
                                    Dim iImageSize As Int64 = dtSource.GetBytes(iColumnIndex, 0, Nothing, 0, 0)
                                    Dim bytBytes(iImageSize - 1) As Byte
                                    dtSource.GetBytes(iColumnIndex, 0, bytBytes, 0, iImageSize)

                                    ' Binary data is written as "\x" followed by hex with no
                                    ' dashes; for example the bytes 0A FF become "\x0AFF".
                                    csvWriter.WriteField(ByteArrayToString(bytBytes), True)
                                Else

                                    If IsDBNull(dtSource.GetValue(i)) Then
                                        csvWriter.WriteField("", False)
                                    Else

                                        csvWriter.WriteField(CheckData(dtSource.GetValue(i).ToString, dtSource.GetValue(i)))
                                    End If
                                End If
                            Next


                            csvWriter.NextRecord()
                        Loop

                        dtSource.Close()

                    End Using
                End Using
            End Using


            ' Success is judged only by the file existing after writing.
            If File.Exists(csvFilePath) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            ' Closes the reader even when writing fails partway.
            If dtSource IsNot Nothing Then dtSource.Close()
        End Try


    End Function

    ''' <summary>
    ''' Drops trailing zero bytes by resizing to the last non-zero index; {1,0,2,0,0} becomes
    ''' {1,0,2}, and an all-zero array becomes empty.
    ''' </summary>
    Public Shared Function TrimEnd(bytes As Byte()) As Byte()
        Dim index As Integer = Array.FindLastIndex(bytes, Function(b) b <> 0)
        Array.Resize(bytes, index + 1)
        Return bytes
    End Function

    Public Shared Function ByteArrayToString(ba As Byte()) As String
        Dim hex As String = BitConverter.ToString(ba)
        Return "\x" & hex.Replace("-", "")
    End Function

    ''' <summary>
    ''' Date values are rewritten as "dd-MMM-yyyy HH:mm:ss", so the month abbreviation follows the
    ''' current culture. Text holding a byte array's default ToString becomes empty, and on an
    ''' exception the function returns Nothing.
    ''' </summary>
    Public Function CheckData(data As String, dataType As Object) As String

        Try
            Dim dateFormat As String = "dd-MMM-yyyy HH:mm:ss"
            If TypeOf dataType Is Date Then
                data = CDate(data).ToString(dateFormat)
            End If

            If data.Contains("System.Byte[]") Then
                Return ""
            Else
                Return data
            End If
        Catch ex As Exception

        End Try
    End Function
End Class
