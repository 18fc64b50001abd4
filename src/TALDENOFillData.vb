''' <summary>
''' Builds result lines in RET and reads per-item parameters from the INI, using keys of the form
''' ID_index_RESULT_param and ID_index_PARAM_param. fillHeader stores a section and index that both
''' fillRow overloads reuse, so it must be called before them. A line is written only when its key
''' maps to a non-empty name.
''' </summary>
Module BSWFillData

    Dim _ID As String
    Dim _index As String

    Sub fillItem(ByVal ID As String, ByVal index As Integer, ByVal param As String, ByVal value As Double)
        Dim cve As String = INI.GetString(ID, ID & "_" & index.ToString & "_RESULT_" & param, "")
        If cve <> "" Then
            ' Commas become dots, so 1,5 under a comma-decimal culture is written as "1.5".
            RET &= cve & "=" & value.ToString.Replace(",", ".") & vbCrLf
        End If
    End Sub

    Sub fillHeader(ByVal ID As String, ByVal index As Integer)
        _ID = ID
        ' The index is stored as text and is read back by fillRow.
        _index = index
    End Sub


    Sub fillRow(ByVal param As String, ByVal value As Double)

        Dim cve As String = INI.GetString(_ID, _ID & "_" & _index.ToString & "_RESULT_" & param, "")
        If cve <> "" Then
            RET &= cve & "=" & value.ToString.Replace(",", ".") & vbCrLf
        End If

    End Sub

    Sub fillRow(ByVal param As String, ByVal value As String)

        Dim cve As String = INI.GetString(_ID, _ID & "_" & _index.ToString & "_RESULT_" & param, "")
        If cve <> "" Then
            RET &= cve & "=" & value.Replace(",", ".") & vbCrLf
        End If

    End Sub
    Function getItemString(ByVal ID As String, ByVal index As Integer, ByVal param As String, ByVal def As String) As String
        ' For the FTP section, index 3 and URL, this reads the key FTP_3_PARAM_URL.
        Return INI.GetString(ID, ID & "_" & index.ToString & "_PARAM_" & param, def)
    End Function

    Function getItemInteger(ByVal ID As String, ByVal index As Integer, ByVal param As String, ByVal def As Integer) As Integer
        Return INI.GetInteger(ID, ID & "_" & index.ToString & "_PARAM_" & param, def)
    End Function

End Module
