Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports CsvHelper
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Collections.Specialized
Public Class WebinstallerDemo_datalayer
    Dim dt As New DataTable
    Dim objCn As classConnection

    ''' <summary>
    ''' Runs the two setup routines with the product name, then reads the "DBNAME" entry under
    ''' "LOCAL" and uses that value as the connection string for objCn.
    ''' </summary>
    Public Sub New(ByVal prdname As String)
        InitApplicationPrep(prdname)
        initializeConnectionObject(prdname)
        Dim connstr As String = getLocalData("DBNAME", "LOCAL")

        objCn = New classConnection(connstr)
    End Sub

    ''' <summary>
    ''' Summarises audit rows between fromdt and todate into a CSV at ExportFilePathwithName, one
    ''' row per description/remarks group with a count and the earliest and latest timestamps. It
    ''' returns False on any exception or when the CSV step fails.
    ''' </summary>
    Public Function getAuditlog(sessionid As String, ExportFilePathwithName As String, prdName As String, fromdt As String, todate As String) As Boolean
        Try

            Dim PosDb As String
            Dim TracDb As String
                ' Picks the POS and TRAC audit database names by product, compared without case;
                ' for example "rpos6.5" selects RPOSAUDITDB and RPOSTracDB.
                Select Case prdName.ToString().ToUpper()
                    Case "RPOS7"
                        PosDb = "MedAudDBRPOS7"
                        TracDb = "RPOS7TracDB"
                Case "RPOS6", "RPOS6.5", "RPOS"
                        PosDb = "RPOSAUDITDB"
                        TracDb = "RPOSTracDB"
                    Case "DE", "DE6"
                        PosDb = "MedAudDBDE"
                        TracDb = "DETracDB"

                End Select

                ' The dates go straight into the SQL text, so each single quote is doubled to keep
                ' it inside the literal; for example O'x becomes O''x.
                fromdt = Replace(fromdt, "'", "''")
                todate = Replace(todate, "'", "''")

                Dim strquery1 As String
                ' Each branch UNIONs a POS-side grouping with the TRAC-side grouping, so both
                ' share the column order product, description, remarks or flag, count, start and
                ' end time; UNION also drops identical rows.
                If prdName.ToLower() = "rpos7" Then
                    ' For RPOS7 the POS side reads the header table and groups by description and
                    ' transaction flag.
                    strquery1 = "Select  'POS' as product, MAH_Tran_Desc ,mah_tran_flag,count(audit_rowid) cnt,min(mah_datetime) As start_DateTime , max(mah_datetime) As end_DateTime from " & PosDb & "..Med_Aud_Header  where mah_datetime  between " & _
                                        "'" & fromdt & "' and " & _
                                        "'" & todate & "' group by MAH_Tran_Desc, mah_tran_flag  UNION  Select 'TRAC' as product, auditlog ,Aud_Remarks,count(aud_seq_id) cnt,min(aud_date) As start_DateTime ,   " & _
                                        "max(aud_date) As end_DateTime from " & TracDb & "..Med_Aud_master where aud_date  between '" & fromdt & "' and '" & todate & "' group by auditlog,Aud_Remarks "
                ElseIf prdName.ToLower() = "de" OrElse prdName.ToLower() = "de6" Then
                    ' For DE the remarks column fills both the description and the remarks slots,
                    ' and rows are labelled 'DE' rather than 'POS'.
                    strquery1 = " Select 'DE' as product, aud_remarks MAH_Tran_Desc ,aud_remarks,count(aud_seq_id) cnt,min(aud_date) As start_DateTime,max(aud_date) As end_DateTime from " & PosDb & "..MED_AUD_MASTER where aud_date  between " & _
                                         " '" & fromdt & "'  and " & _
                                       " '" & todate & "' group by aud_remarks, aud_remarks UNION Select 'TRAC' as product, auditlog ,Aud_Remarks,count(aud_seq_id) cnt,min(aud_date) As start_DateTime ," & _
                                        " max(aud_date) As end_DateTime from  " & TracDb & "..Med_Aud_master where aud_date between " & _
                                          " '" & fromdt & "'  and " & _
                                        " '" & todate & "' group by auditlog,Aud_Remarks"
                Else
                    ' Every other product name groups the POS side by transaction type and
                    ' remarks.
                    strquery1 = "Select 'POS' as product, aud_tran_type MAH_Tran_Desc ,aud_remarks,count(aud_seq_id) cnt,min(aud_date) As start_DateTime , max(aud_date) As end_DateTime from  " & PosDb & "..MED_AUD_MASTER  where aud_date  between '" & fromdt & "' and '" & todate & "' group by aud_tran_type, aud_remarks  UNION  Select 'TRAC' as product, auditlog ,Aud_Remarks,count(aud_seq_id) cnt,min(aud_date) As start_DateTime ,   " & _
                                                  "max(aud_date) As end_DateTime from " & TracDb & "..Med_Aud_master where aud_date  between '" & fromdt & "' and '" & todate & "' group by auditlog,Aud_Remarks "
                End If
                ' The reader is handed to the CSV generator, which reads it to the end and closes
                ' it.
                Dim dtSource As System.Data.OleDb.OleDbDataReader = objCn.GetDatareader(strquery1, Nothing)
                Dim csv As New clsCSVGenerator(dtSource, ExportFilePathwithName)
                If Not csv.doProcess() Then Return False


            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds a multipart/form-data body in memory, POSTs it to url and returns the response body
    ''' as text. Form fields go first, then one part per file, all named "audit_file" with content
    ''' type application/zip.
    ''' </summary>
    Public Function UploadFilesToRemoteUrl(url As String, files As String(), Optional formFields As NameValueCollection = Nothing) As String
        ' The boundary ends in the current tick count in hex, so each call gets a fresh value;
        ' ticks of 255 would add "ff".
        Dim boundary As String = "----------------------------" + DateTime.Now.Ticks.ToString("x")

        Dim request = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Method = "POST"
        request.KeepAlive = True
        Dim requestStream As Stream = New MemoryStream()

        ' Every file part starts with CRLF, "--boundary", CRLF; the trailer ends the body with
        ' "--boundary--".
        Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(vbCr & vbLf & "--" & boundary & vbCr & vbLf)
        Dim trailer = Encoding.ASCII.GetBytes(vbCr & vbLf & "--" & boundary & "--")

        ' This template carries its own boundary line, so form fields do not write boundaryBytes
        ' separately.
        Dim boundaryTemplate As String = vbCr & vbLf & "--" & boundary & vbCr & vbLf & "Content-Disposition: form-data; name=""{0}"";" & vbCr & vbLf & vbCr & vbLf & "{1}"

        If formFields IsNot Nothing Then
            For Each key As String In formFields.Keys
                Dim formItem As String = String.Format(boundaryTemplate, key, formFields(key))
                Dim formItemBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
                requestStream.Write(formItemBytes, 0, formItemBytes.Length)
            Next
        End If


        Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & vbCr & vbLf & "Content-Type: application/zip" & vbCr & vbLf & vbCr & vbLf

        For i As Integer = 0 To files.Length - 1
            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
            ' Only the file name is sent, so "C:\out\a.zip" goes out as "a.zip".
            Dim header As String = String.Format(headerTemplate, "audit_file", Path.GetFileName(files(i)))
            Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
            requestStream.Write(headerBytes, 0, headerBytes.Length)

            ' Each file is read with a single Read call into a buffer sized from the file length,
            ' and only the bytes actually read are copied into the body.
            Using fileStream As New FileStream(files(i), FileMode.Open, FileAccess.Read)
                Dim buffer As Byte() = New Byte(fileStream.Length) {}
                Dim bytesRead As Integer = 0
                bytesRead = fileStream.Read(buffer, 0, buffer.Length)

                requestStream.Write(buffer, 0, bytesRead)
            End Using
        Next

        requestStream.Write(trailer, 0, trailer.Length)
        ' Buffering the whole body first makes its length known, and HttpWebRequest needs
        ' ContentLength set before the request stream is opened.
        request.ContentLength = requestStream.Length

        Using requestStream2 As Stream = request.GetRequestStream()
            ' Rewinds the memory stream so the copy starts at the first byte.
            requestStream.Position = 0
            Dim tempBuffer As Byte() = New Byte(requestStream.Length - 1) {}
            requestStream.Read(tempBuffer, 0, tempBuffer.Length)
            requestStream.Close()
            requestStream2.Write(tempBuffer, 0, tempBuffer.Length)

        End Using

        ' Getting the response sends the request. Errors are not caught here, so they reach the
        ' caller.
        Using response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Return (New StreamReader(responseStream)).ReadToEnd()
        End Using
    End Function
End Class
