'==============================================================
' Contains a class for accessing an INI file; the INI is parsed
' on loading and added to a hashtable. All keys are saved in
' upper case and all keys are case-insensitive.
'==============================================================

Class IniTool
    '==============================================================
    '-- ClassAttributes --
    '==============================================================
    Private dHeaders As StringDictionary
    ''' <summary>
    ''' Path given to Load; Save writes to it and Backup copies it, so both need Load to have run
    ''' first.
    ''' </summary>
    Private gblPath As String
    ''' <summary>
    ''' Dirty flag: LoadFile and a completed Save clear it, WriteKey and RemoveKey set it only when
    ''' they change something, and Clear and ReplaceIniFile set it unconditionally; Save writes
    ''' nothing while it is False.
    ''' </summary>
    Private bChanged As Boolean

    '==============================================================
    '-- ClassInitialisation --
    '==============================================================
    Private Sub Class_Initialize_Renamed()
        ' One flat dictionary holds both kinds of entry: a section entry keyed by its upper-case
        ' name with the name as written as its value, and a setting keyed 'SECTION~KEY' in upper
        ' case with its value; the '~' is what Keys, Headers and Save use to tell them apart.
        dHeaders = New StringDictionary
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()

        If Not (dHeaders Is Nothing) Then
            SyncLock dHeaders.SyncRoot
                dHeaders.Clear()
            End SyncLock

            dHeaders = Nothing
        End If

    End Sub

    '==============================================================
    '-- ClassTermination --
    '==============================================================
    Public Sub Close()
        ' Close is final: afterwards Read, WriteKey, RemoveKey and Clear throw because the
        ' dictionary is Nothing, LoadFile swallows that error, and Save writes nothing.
        Class_Terminate_Renamed()
    End Sub

    '===========================================================
    ' Load - Uses our TextStream class to open the file
    '===========================================================
    Public Sub Load(ByVal fPath As String)

        gblPath = fPath
        ' tsoNet supplies the file contents as one string; LoadFile discards whatever was loaded
        ' before.
        Using tmp As New tsoNet(fPath)

            LoadFile(tmp.ReadAll)
            tmp.Close()
        End Using

    End Sub

    '===========================================================
    ' LoadFile - Parses the contents of the file
    '===========================================================
    Private Sub LoadFile(ByVal sIn As String)
        Dim Stage As Integer

        Dim currdata() As String
        Dim i, j, k As Integer
        Dim CurrHeader As String
        Dim TestData As String
        Dim KeyName As String
        Dim KeyVal As String

        ' Any exception ends parsing silently, keeping the entries added so far.
        Try
            Stage = 10
            CurrHeader = ""
            bChanged = False

            SyncLock dHeaders.SyncRoot
                ' Reloading replaces all entries; an empty input leaves the dictionary empty.
                dHeaders.ClearAll()

                If sIn <> "" Then


                    ' Lines are split on CR LF only, and each line is trimmed before it is
                    ' classified.
                    currdata = Split(sIn, vbCrLf)
                    k = currdata.Length - 1
                    For j = 0 To k
                        Stage = 70
                        TestData = Trim(currdata(j))
                        If TestData.Length > 0 Then
                            '===========================================================
                            '    See if we are reading a [HEADER]
                            '===========================================================
                            Stage = 90
                            ' A section line must start with '[' and end with ']'; its inner text
                            ' becomes the section for all following settings, so settings before
                            ' any section are stored under an empty section as '~KEY'.
                            If (TestData.Substring(0, 1) = "[") And (TestData.Substring(TestData.Length - 1) = "]") Then
                                Stage = 100
                                CurrHeader = TestData.Substring(1, TestData.Length - 2)

                                Stage = 110
                                If Not dHeaders.ContainsKey(CurrHeader) Then
                                    Stage = 120
                                    dHeaders.Add(CurrHeader.ToUpper, CurrHeader)
                                    Stage = 130
                                End If
                                Stage = 140
                            Else

                                '===========================================================
                                '    If it's not a [Header], read the Key/Value pair
                                '===========================================================
                                Stage = 150
                                If Trim(TestData).Length > 0 Then
                                    Stage = 160
                                    ' InStr is 1-based, so i is one past the end of the key name,
                                    ' and lines without '=' are ignored. Only the whole line was
                                    ' trimmed, so 'Port = 80' under [Net] stores 'NET~PORT ' with
                                    ' value ' 80'.
                                    i = InStr(TestData, "=")

                                    Stage = 170
                                    If i > 0 Then
                                        Stage = 180
                                        KeyName = TestData.Substring(0, i - 1)

                                        Stage = 190
                                        KeyVal = TestData.Substring(i)

                                        TestData = CurrHeader.ToUpper & "~" & KeyName.ToUpper

                                        Stage = 200
                                        ' A key repeated within a section keeps its first value.
                                        If Not dHeaders.ContainsKey(TestData) Then
                                            Stage = 210
                                            dHeaders.Add(TestData, KeyVal)

                                            Stage = 220
                                        End If
                                        Stage = 230
                                    Else
                                        Stage = 240
                                    End If

                                    Stage = 250
                                End If
                                Stage = 270
                            End If
                        End If
                    Next

                    Stage = 310
                Else
                    Stage = 320
                End If
            End SyncLock

        Catch ex As Exception
        End Try

    End Sub

    '===========================================================
    ' ReplaceIniFile - load new contents and save them
    '===========================================================
    Public Sub ReplaceIniFile(ByVal sFileContents As String)

        ' The argument is a file path: this loads the file at that path (and closes it again).
        ' bChanged is forced so Save writes to gblPath even if nothing differs.
        LoadFile(IO.File.ReadAllText(sFileContents))
        bChanged = True
        Save()

    End Sub

    Public Sub DumpHashTable()

    End Sub

    '===========================================================
    ' Read an Item from the Hash Table - return a default value
    ' if the 'header/key' does not exist
    '===========================================================
    Public Function Read(ByVal Header As String, ByVal Key As String, ByVal defaultvalue As String) As String

        SyncLock dHeaders.SyncRoot

            ' Both parts are upper-cased, so lookups ignore case; a section name alone never
            ' matches because the lookup key always contains '~'.
            If dHeaders.ContainsKey(Header.ToUpper & "~" & Key.ToUpper) Then
                Return dHeaders.Item(Header.ToUpper & "~" & Key.ToUpper)
            Else
                Return defaultvalue
            End If

        End SyncLock

    End Function

    '===========================================================
    ' WriteKey - You must SAVE after this is done! This just 
    ' changes stuff in memory
    '===========================================================
    Public Sub WriteKey(ByVal Header As String, ByVal Key As String, ByVal NewValue As String)
        Dim hdr_hash As String
        Dim key_hash As String
        SyncLock dHeaders.SyncRoot
            hdr_hash = Header.ToUpper
            ' Writing a key to a new section also creates the section entry, so Save emits its
            ' header line.
            If Not (dHeaders.ContainsKey(hdr_hash)) Then
                dHeaders.Add(hdr_hash, Header)

                bChanged = True
            End If
            key_hash = hdr_hash & "~" & Key.ToUpper
            If (dHeaders.ContainsKey(key_hash)) Then
                ' Storing an identical value leaves bChanged alone, so a later Save does not
                ' rewrite the file.
                If Not (dHeaders(key_hash) = NewValue) Then
                    dHeaders(key_hash) = NewValue
                    bChanged = True
                End If
            Else
                dHeaders.Add(key_hash, NewValue)

                bChanged = True
            End If
        End SyncLock
    End Sub

    '===========================================================
    ' RemoveKey - you must also SAVE after this is done!
    '===========================================================
    Public Sub RemoveKey(ByVal Header As String, ByVal Key As String)

        Dim HashS As String

        SyncLock dHeaders.SyncRoot

            ' Upper-casing the joined string gives the same key as Read and WriteKey; the section
            ' entry itself stays, so an emptied section is still saved as a header.
            HashS = (Header & "~" & Key).ToUpper
            If dHeaders.ContainsKey(HashS) Then
                dHeaders.Remove(HashS)
                bChanged = True
            End If

        End SyncLock

    End Sub

    '===========================================================
    ' RemoveSection - remove all keys of a section
    '===========================================================
    Public Sub RemoveSection(ByVal Header As String)

        Dim sKeys() As String
        Dim i As Integer

        SyncLock dHeaders.SyncRoot
            ' Keys returns the stored upper-case key names, which RemoveKey accepts because it
            ' upper-cases again; Nothing means the section has no settings. SyncLock is re-entrant
            ' for the same thread, so the nested locks in Keys and RemoveKey do not block, and
            ' Exit Sub still releases it.
            sKeys = Keys(Header)
            If sKeys Is Nothing Then Exit Sub

            For i = 0 To sKeys.Length - 1
                RemoveKey(Header, sKeys(i))
            Next
        End SyncLock
    End Sub

    '===========================================================
    ' Headers - returns list of all header in the IniFile
    '===========================================================
    Public Function Headers() As String()

        Dim RetVal As String = ""
        Dim enum1 As IEnumerator
        Dim str1 As String

        ' put all our headers in a single string
        SyncLock dHeaders.SyncRoot
            enum1 = dHeaders.Keys.GetEnumerator()
            Do While (enum1.MoveNext())

                str1 = CStr(enum1.Current)

                ' Only section entries store a value equal to their key apart from case, so this
                ' picks them out and returns the names as first written.
                If (str1.ToUpper = dHeaders.Item(str1).ToUpper) Then
                    RetVal = RetVal & dHeaders.Item(str1) & "~"
                End If

            Loop
        End SyncLock

        ' clean-up our trailing ~
        If RetVal.Length > 0 Then RetVal = RetVal.Substring(0, RetVal.Length - 1)

        ' Names are joined with '~' and split again, so with no sections the result is a
        ' one-element array holding an empty string.
        Return Split(RetVal, "~")

    End Function

    '===========================================================
    ' Keys - get all keys in a specific header
    '===========================================================
    Public Function Keys(ByVal Header As String) As String()
        Dim arrStr() As String
        Dim arrTok() As String = Nothing
        Dim i As Integer
        Dim match_str As String
        Dim enum1 As IEnumerator

        SyncLock dHeaders.SyncRoot
            ' build match string
            match_str = Header.ToUpper
            ' look for a match
            enum1 = dHeaders.Keys.GetEnumerator()
            Do While (enum1.MoveNext())
                arrStr = CStr(enum1.Current).Split("~")
                ' Only 'SECTION~KEY' entries split into two or more parts; the section part is
                ' compared to the upper-cased argument and the part after '~' is collected. The
                ' array grows by one per match, its order follows the dictionary's enumeration,
                ' and Nothing is returned when nothing matches.
                If arrStr.Length - 1 > 0 Then
                    If match_str = arrStr(0) Then
                        If arrTok Is Nothing Then
                            ReDim arrTok(0)
                            arrTok(0) = arrStr(1)
                            i = 0
                        Else
                            i += 1
                            ReDim Preserve arrTok(i)
                            arrTok(i) = arrStr(1)
                        End If
                    End If
                End If
            Loop
            Return arrTok
        End SyncLock

    End Function

    '===========================================================
    ' Clear - Clears the Hash Table and Ini File of all values
    '===========================================================
    Public Sub Clear()

        ' Marking the object changed makes the next Save rewrite the file from the emptied
        ' dictionary.
        dHeaders.ClearAll()
        bChanged = True

    End Sub

    '==============================================================
    '-- Save the file
    '==============================================================

    Public Sub Save()
        Try
            Dim ptr As IDictionaryEnumerator
            Dim dEntry As DictionaryEntry
            Dim hEntry As KeyValuePair(Of String, String)

            Dim gName() As String
            Dim bList As SortedList(Of String, String)
            Dim gblKey, gblValue As String
            ' no saving needed...
            If bChanged = False Then Exit Sub
            ' make a copy that we can sort
            bList = New SortedList(Of String, String)
            ' Entries are copied into a SortedList because a string sorts before any longer string
            ' it prefixes, so 'NET' precedes 'NET~HOST' and 'NET~PORT' and each section header is
            ' written before its own settings.
            If Not (dHeaders Is Nothing) Then
                'sort it for friendlinessss
                SyncLock dHeaders.SyncRoot
                    ptr = dHeaders.GetEnumerator
                    Do While ptr.MoveNext
                        dEntry = ptr.Current
                        bList.Add(CStr(dEntry.Key), CStr(dEntry.Value))
                    Loop
                End SyncLock
                Using tmp As New tsoNet(gblPath)
                    ' clean...
                    tmp.Clear()
                    ' now write out our new file
                    SyncLock tmp.SyncRoot
                        For Each hEntry In bList

                            gblKey = hEntry.Key
                            gblValue = hEntry.Value

                            ' Splitting on '~' tells the two kinds apart: two parts give a
                            ' 'KEY=value' line, one part a '[SECTION]' line. Both come from the
                            ' upper-cased dictionary keys, so the saved file has upper-case
                            ' section and key names.
                            gName = gblKey.Split("~")
                            If gName.Length - 1 > 0 Then
                                tmp.Writeline(gName(1) & "=" & hEntry.Value)
                            Else
                                tmp.Writeline("[" & gName(0) & "]")
                            End If

                        Next
                    End SyncLock
                    ' OK, now we have saved, we do NOT want to save the file again
                    ' until changes are made...
                    bChanged = False
                    tmp.Close()
                End Using
            End If
        Catch ex As Exception
            ' On failure bChanged stays True, so the next Save tries again; the error is logged
            ' only when GlobalData.oHS is set.
            If Not (GlobalData.oHS Is Nothing) Then
                Common.hsWritelogEx("dalraTo", "IniTool Save " & gblPath, ex.Message)
            End If
        End Try
    End Sub


    Public Sub Backup()
        'make a backup of the file; the backups are numbered 0-9

        Dim Stage As Integer

        Dim paths() As String
        Dim max As Date
        Dim maxname As String
        Dim t As Date
        Dim pointp As Integer
        Dim pointp2 As String
        Dim thename, arrfname As String
        Dim lowerName As String
        Dim cmpLen As Integer

        Try
            Stage = 20
            If System.IO.File.Exists(gblPath) Then
                Stage = 30
                ' This baseline date is older than any backup; if no backup is found maxname stays
                ' at gblPath & '9', so the first backup gets suffix 0.
                max = New Date(1900, 1, 1)
                Stage = 40
                maxname = gblPath & "9"
                pointp = InStrRev(gblPath, GlobalData.Slash)
                If pointp = 0 Then Exit Sub
                ' InStrRev is 1-based, so these split the path into the folder without its
                ' trailing separator and the bare file name; a path without a separator makes no
                ' backup.
                pointp2 = gblPath.Substring(0, pointp - 1)
                thename = gblPath.Substring(pointp)
                Stage = 60
                ' get all files in the directory
                Stage = 70
                paths = System.IO.Directory.GetFiles(pointp2)
                ' find most recent backup file
                Stage = 80
                lowerName = thename.ToLower
                Stage = 90
                cmpLen = lowerName.Length
                Stage = 100
                For Each arrfname In paths
                    Stage = 110
                    pointp = InStrRev(arrfname, GlobalData.Slash)
                    If pointp > 0 Then
                        ' just the filename
                        thename = arrfname.Substring(pointp)
                    Else
                        thename = arrfname
                    End If
                    ' Candidates are files in the same folder whose name is longer than the INI
                    ' name and starts with it, ignoring case; the newest by last write time wins.
                    If thename.Length > cmpLen Then
                        Stage = 120
                        If thename.Substring(0, cmpLen).ToLower = lowerName Then
                            t = System.IO.File.GetLastWriteTime(pointp2 & GlobalData.Slash & thename)
                            Stage = 130
                            If t > max Then
                                Stage = 140
                                max = t
                                Stage = 150
                                maxname = thename
                            End If
                        End If
                    End If
                    Stage = 160
                Next
                Stage = 170
                ' The next number is the last character of the newest candidate plus one, wrapping
                ' at 10: newest 'app.ini7' gives 'app.ini8', 'app.ini9' gives 'app.ini0', and a
                ' non-digit last character reads as 0 through Val, giving suffix 1.
                maxname = gblPath & CStr((Val(maxname.Substring(maxname.Length - 1)) + 1) Mod 10)
                ' File.Copy without the overwrite argument throws if the target exists, so an
                ' earlier backup in that slot is deleted first.
                If System.IO.File.Exists(maxname) Then
                    System.IO.File.Delete(maxname)
                End If
                ' make backup file following the one with largest date
                Stage = 180
                System.IO.File.Copy(gblPath, maxname)
                Stage = 220
            End If
        Catch ex As Exception
            Stage = 240
            ' Errors are logged only when GlobalData.hs is set; otherwise they are dropped.
            If Not (GlobalData.hs Is Nothing) Then
                Stage = 250
                Common.hsWritelogEx("dalraTo", "IniTool Backup " & gblPath, ex.Message)
                Stage = 260
            End If
        End Try

    End Sub


End Class
