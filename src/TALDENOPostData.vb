Imports System.Net
Imports System.IO

Module BSWPostData
    Public Function PostData() As Boolean

        Dim SEC As String
        ' A non-empty QOE server setting replaces ServerSEC for this post and all later ones.
        SEC = BSWVars.INI.GetStringFrom("QOE", "QOE", "SERVER", "")
        If SEC <> "" Then

            BSWVars.ServerSEC = SEC

        End If

        'RET=\parameter PNG_#_AVG=xx  "\r\n"

        Dim Linea As String
        Dim Lineas As Array
        Dim ok As Boolean = True
        ' Nothing gathered means nothing to send, and this counts as success.
        If BSWVars.RET = "" Then
            Return ok

        End If

        BSW.ActionStatus.Text = "POSTING"
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim dataStream As Stream = Nothing

        ' Create a new request to the above mentioned URL.

        Dim myHttpWebRequest1 As HttpWebRequest = CType(System.Net.WebRequest.Create(New Uri(BSWVars.ServerSEC + "/api/setData/" + BSWVars.BMONITORID + "/post")), HttpWebRequest)


        ' Set Method Type

        myHttpWebRequest1.Method = "POST"
        myHttpWebRequest1.ContentType = "application/x-www-form-urlencoded"

        ' Build a string containing all the parameters.
        Dim nonulllinea As String = ""
        ' Split with vbCrLf splits only on the carriage return, so kept lines keep their line feed
        ' and the appended vbCr restores CR/LF pairs. Commas become dots so decimals use a dot.
        Lineas = BSWVars.RET.Split(vbCrLf)
        For Each Linea In Lineas
            ' Drops lines whose server key fell back to the -1 default.
            If Linea.IndexOf("-1=") = -1 Then 'AVOID -1's
                nonulllinea += Linea.Replace(",", ".") + vbCr
            End If

        Next

        ' Set only while U is 0, so later posts reuse these seconds since 1970 UTC.
        If BSWVars.U = 0 Then
            BSWVars.U = (DateAndTime.Now.ToUniversalTime - New DateTime(1970, 1, 1)).TotalSeconds
            BSWVars.UTC = (DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds
        End If

        ' Create the post data for the request.

        Dim postBody As String
        '08/09/2015
        ' BSWVars.UTC +offset saved next to u as UTC
        Dim tz As TimeZone = TimeZone.CurrentTimeZone
        Dim dt As DateTime = DateTime.Now
        Dim td As TimeSpan = tz.GetUtcOffset(dt)
        ' The implicit conversion rounds the offset to whole seconds. At UTC+2 it is 7200, so UTC
        ' is sent 7200 above u.
        Dim gmtoffset As Integer = td.TotalSeconds

        'u = XXXXXXX
        'UTC = XXXXXXXX+offset
        'offset = gmtoffset
        'GUID = APPGUID

        postBody = "u=" & Math.Round(BSWVars.U, 0).ToString _
                & "&UTC=" & (Math.Round(BSWVars.UTC, 0) + gmtoffset).ToString _
                & "&offset=" & gmtoffset.ToString _
                & "&GUID=" & BSWVars.APPGUID _
                & "&HOST=" & System.Net.Dns.GetHostName _
                & "&SERIALNUMBER=" & BSWVars.SERIE _
                & "&data=" & nonulllinea.Replace("=", " ")

        BSWError.WriteLog("CLOCK PostData()=====>", (Math.Round(BSWVars.UTC, 0) + gmtoffset).ToString)

        ' Each "key=value" line is sent as "key value". If only whitespace remains, RET is cleared
        ' and nothing is sent or saved.
        If nonulllinea.Replace("=", " ").Trim = "" Then
            'EMPTY DATA, NOTHING TO POST
            BSWVars.RET = ""
            Return ok

        End If

        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(postBody)
        ' Set the ContentLength property of the WebRequest.

        myHttpWebRequest1.ContentLength = byteArray.Length

        ' Write the data to the request stream.

        Try
            dataStream = myHttpWebRequest1.GetRequestStream()

            ' A failed write is only logged; GetResponse below decides the result.
            dataStream.Write(byteArray, 0, byteArray.Length)


        Catch ex As Exception
            BSWError.WriteLog("POST ERROR", ex.Message)
        Finally

            If (dataStream IsNot Nothing) Then
                dataStream.Close()

            End If


        End Try

        ' Every body is copied to a daily folder whatever the outcome. Names use the culture's
        ' short date and time with separators removed, so they resolve to the minute, and a second
        ' post in the same minute replaces the file.
        Dim Dir As String = "c:\pridenor\POSTLOG\" + DateAndTime.Now.ToShortDateString.Replace("-", "").Replace("/", "")
        Try
            System.IO.Directory.CreateDirectory(Dir)
        Catch ex As Exception

        End Try

        Try

            Dim secondlog As String = Dir + "\" + DateAndTime.Now.ToShortDateString.Replace("-", "").Replace("/", "") + "-" + DateAndTime.Now.ToShortTimeString.Replace(":", "") + ".dat"
            System.IO.File.WriteAllText(secondlog, postBody)

        Catch ex As Exception

        End Try

        ' Get the response.

        Try
            myHttpWebResponse = myHttpWebRequest1.GetResponse()

            Dim reader As New StreamReader(myHttpWebResponse.GetResponseStream())

            ' Read the contents.

            Dim responseFromServer As String = reader.ReadToEnd()

            ' Write the post to the log
            BSWError.WriteLog("POST", responseFromServer)
            BSWVars.INI.counterAdd("POST_OK")
            BSWVars.RET = ""

        Catch ex As Exception
            BSWError.WriteLog("POST ERROR", ex.Message)
            BSWVars.INI.counterAdd("POST_ERROR")

            ' Failed bodies go to the POST folder for RetryPost. RET is cleared either way, so the
            ' data is resent only from that file, whose name is unique so that no earlier body is
            ' replaced. This folder is not created here, so a failed write leaves the function once
            ' the Finally has run.
            Dim postsec As String = "c:\pridenor\POST\" + DateAndTime.Now.ToShortDateString.Replace("-", "").Replace("/", "") + "-" + DateAndTime.Now.ToShortTimeString.Replace(":", "") + "-" + Guid.NewGuid.ToString("N") + ".dat"
            System.IO.File.WriteAllText(postsec, postBody)
            BSWVars.RET = ""
            ok = False

        Finally

            If (myHttpWebResponse IsNot Nothing) Then
                myHttpWebResponse.Close()
            End If

        End Try
        BSW.ActionStatus.Text = "POSTING DONE"
        ' False only when the response could not be obtained or read.
        Return ok

    End Function

    ''' <summary>
    ''' Resends each saved body unchanged, with its original timestamps, to the server now in
    ''' ServerSEC.
    ''' </summary>
    Public Sub RetryPost()
        'Post Pending Data
        BSWError.WriteLog("INFO", "Post Pending Data")
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim dataStream As Stream = Nothing
        Try


            ' A missing folder throws and the outer Catch ends the retry with nothing sent.
            Dim dir As New IO.DirectoryInfo("c:\pridenor\POST\")
            Dim arch As IO.FileInfo()
            arch = dir.GetFiles
            Dim FullBody As String

            For Each Ar As System.IO.FileInfo In arch
                FullBody = IO.File.ReadAllText(Ar.FullName)
                Try

                    ' A body without "data=" throws here and is deleted by the Catch below. Data
                    ' must exceed 7 characters, that is at least 3 after "data=", or the file is
                    ' deleted as empty.
                    Dim Data As String = FullBody.Substring(FullBody.IndexOf("data="))
                    If Data.Length > 7 Then

                        myHttpWebResponse = Nothing
                        dataStream = Nothing

                        ' Create a new request to the above mentioned URL.
                        Dim myHttpWebRequest1 As HttpWebRequest = CType(System.Net.WebRequest.Create(New Uri(BSWVars.ServerSEC + "/api/setData/" + BSWVars.BMONITORID + "/post")), HttpWebRequest)
                        BSWError.WriteLog("POST TO", BSWVars.ServerSEC + "/api/setData/" + BSWVars.BMONITORID + "/post")

                        ' Set Method Type
                        myHttpWebRequest1.Method = "POST"
                        myHttpWebRequest1.ContentType = "application/x-www-form-urlencoded"
                        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(FullBody)
                        ' Set the ContentLength property of the WebRequest.
                        myHttpWebRequest1.ContentLength = byteArray.Length

                        ' Write the data to the request stream.
                        Try
                            dataStream = myHttpWebRequest1.GetRequestStream()
                            dataStream.Write(byteArray, 0, byteArray.Length)
                        Catch ex As Exception
                            BSWError.WriteLog("POST RETRY ERROR", ex.Message)
                        Finally
                            If (dataStream IsNot Nothing) Then
                                dataStream.Close()
                            End If

                        End Try

                        BSWError.WriteLog("POST", "Retry Done")


                        ' Get the response.

                        Try
                            myHttpWebResponse = myHttpWebRequest1.GetResponse()
                            BSWError.WriteLog("POST RETRY", "Get Response")

                            Dim reader As New StreamReader(myHttpWebResponse.GetResponseStream())

                            ' Read the contents.

                            Dim responseFromServer As String = reader.ReadToEnd()

                            ' Write the post to the log
                            BSWError.WriteLog("POST RETRY", responseFromServer)
                            ' A file is deleted only after the server's answer is read, so on
                            ' failure it stays for the next retry.
                            IO.File.Delete(Ar.FullName)
                            BSWVars.INI.counterAdd("POST_RETRY_OK")


                        Catch ex As Exception
                            BSWError.WriteLog("POST", ex.Message)
                            BSWVars.INI.counterAdd("POST_RETRY_ERROR")
                        Finally

                            If (myHttpWebResponse IsNot Nothing) Then
                                myHttpWebResponse.Close()
                            End If

                        End Try


                    Else

                        'EMPTY POST
                        IO.File.Delete(Ar.FullName)

                    End If

                Catch ex As Exception
                    ' Any other failure for this file deletes it without sending.
                    IO.File.Delete(Ar.FullName)

                End Try

            Next

        Catch ex As Exception

        End Try
        BSWError.WriteLog("INFO", "Post Pending Data Completed")

    End Sub

End Module
