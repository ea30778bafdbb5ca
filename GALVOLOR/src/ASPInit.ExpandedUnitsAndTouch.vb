' Builds "type:unit:number" keys into a caller's dictionary, and loads the touch-sensor indexes to
' hide from an ini setting. ExpandedUnits adds eight keys per unit for most types but one key per
' entry for type 4. InitUserTouch zeroes gUserSensorIndex and then refills it.
Partial Module ASPInit
 
    Private Sub ExpandedUnits(ByRef col As Dictionary(Of String, String), ByVal s As String, ByVal iType As Short)
        Dim keyname As String = ""
        Try
            If s = "" Then Exit Sub
            Dim u() As String
            ' Type 4 entries are split on gHSDelimiter and carry their own letter and number, so
            ' "A5" gives type:A:5. Other types split on commas and get numbers 1 to 8.
            If iType = 4 Then
                u = Split(s, gHSDelimiter)
            Else
                u = Split(s, ",")
            End If
            For ii As Integer = 0 To u.Length - 1
                If iType <> 4 Then
                    For i As Short = 1 To 8
                        keyname = RTData.rtsModuleType(iType) & ":" & Trim(u(ii)) & ":" & i
                        ' A key that is already present is kept once, and the remaining units
                        ' are still added.
                        col(keyname) = keyname
                    Next
                Else
                    If u(ii) <> "" Then
                        keyname = RTData.rtsModuleType(iType) & ":" & u(ii).Substring(0, 1) & ":" & u(ii).Substring(1)
                        col(keyname) = keyname
                    End If
                End If
            Next
        Catch ex As Exception
            ' An error is logged with the last key built; keys already added stay in the
            ' dictionary.
            Common.hsWritelogEx("dalraTo", "ExpandedUnits " & keyname & ", s=" & s & ", iType=" & iType, ex.Message)
        End Try
    End Sub

    Public Sub InitUserTouch()
        gUserSensorIndex(0) = 0
        gUserSensorIndex(1) = 0
        gUserSensorIndex(2) = 0
        gUserSensorIndex(3) = 0
        gUserSensorIndex(4) = 0
        gUserSensorIndex(5) = 0

        Dim sHide As String = RTData.rtsHouseCode & 69 & "," & _
                       RTData.rtsHouseCode & 67 & "," & _
                       RTData.rtsHouseCode & 68 & "," & _
                       RTData.rtsHouseCode & 71 & "," & _
                       RTData.rtsHouseCode & 78 & "," & _
                       RTData.rtsHouseCode & 82

        sHide = hs.GetIniSetting("HIDE", "Touch", sHide, "dalraTo.ini")

        If sHide = "" Then Exit Sub
        Dim u() As String = Split(sHide, ",")
        Dim iIdx As Short = 0
        For i As Integer = 0 To u.Length - 1
            sHide = u(i)

            If sHide <> "" Then
                ' The first character is dropped and Val reads the rest, so "A69" stores 69.
                gUserSensorIndex(iIdx) = CShort(Val(sHide.Substring(1)))
                iIdx = iIdx + 1
                ' Entries beyond the array's length are ignored.
                If iIdx > gUserSensorIndex.Length - 1 Then Exit Sub
            End If
        Next i
    End Sub

End Module
