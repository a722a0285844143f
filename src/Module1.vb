' Converts every worksheet of the .xlsx workbooks in two Desktop folders to CSV through Excel. It
' then rearranges the columns of each CSV into one fixed 58-column layout and writes all rows to a
' single CSV on the Desktop. Main fills the two header dictionaries first, and consolidate depends
' on them to find which input column carries the header text for each output column. Both
' dictionaries and the row collection are module-level state shared by the two steps. Rows from
' the sample2 folder are written before those from sample1, under one fixed header line.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Reflection
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Module Module1
    ''' <summary>
    ''' Output rows, each already joined into one comma-separated string, kept in the order the
    ''' input files are read; recreated at the start of consolidate.
    ''' </summary>
    Dim consolidated As Collection
    ''' <summary>
    ''' Maps each output column number (0 to 57, stored as string keys) to the header text sought in
    ''' sample1 CSVs; "NA" and "TBD" mark columns that are not looked up and are instead filled with
    ''' that literal word.
    ''' </summary>
    Dim sample1headers As New System.Collections.Specialized.StringDictionary
    ''' <summary>
    ''' Same mapping for sample2 CSVs, where Source and Target columns share header texts, e.g. keys
    ''' 8 and 22 are both "eNB OAM VLAN" and 17 and 31 are both "Cabinet".
    ''' </summary>
    Dim sample2headers As New System.Collections.Specialized.StringDictionary

    Sub Main()
        ' buildHeaders must run first; with empty dictionaries no input column would be mapped and
        ' every output row would be only empty fields.
        Call buildHeaders()
        Call consolidate()
    End Sub

    Sub consolidate()
        ' One Excel instance is used for every workbook in both folders.
        Dim XlApp As New Excel.Application
        Dim XlBook As Excel.Workbook
        Dim XlWorksheet As Excel.Worksheet
        Dim directoryName As String
        Dim filename() As String


        consolidated = New Collection

        'sample1
        directoryName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\xlsx\sample1"
        ' CSVs left from an earlier run are deleted first so the later *.csv scans read only files
        ' produced now; a file that cannot be deleted is skipped without a message.
        filename = Directory.GetFiles(directoryName, "*.csv", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Try
                File.Delete(oneFile)
            Catch
            End Try
        Next

        'sample2
        directoryName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\xlsx\sample2"
        filename = Directory.GetFiles(directoryName, "*.csv", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Try
                File.Delete(oneFile)
            Catch
            End Try
        Next

        ' directoryName still points at sample2 here. Each sheet is saved as its own CSV named
        ' after the workbook plus the sheet number, e.g. book.xlsx with two sheets gives
        ' book.xlsx1.csv and book.xlsx2.csv in the same folder, which the *.csv scans below then
        ' pick up.
        filename = Directory.GetFiles(directoryName, "*.xlsx", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Dim numSheets As Integer
            Dim itr As Integer

            Console.WriteLine(oneFile)
            Try
                ' Any failure while opening or saving a workbook is swallowed and the loop moves
                ' on to the next file.
                XlBook = XlApp.Workbooks.Open(oneFile)
                numSheets = XlBook.Sheets.Count
                For itr = 1 To numSheets
                    XlWorksheet = XlBook.Worksheets.Item(itr)
                    XlWorksheet.SaveAs(oneFile & CStr(itr) & ".csv", FileFormat:=XlFileFormat.xlCSV)
                Next
                XlBook.Close()
            Catch
            End Try
        Next

        'sample1
        directoryName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\xlsx\sample1"
        ' Same per-sheet CSV conversion, now for the sample1 workbooks.
        filename = Directory.GetFiles(directoryName, "*.xlsx", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Dim numSheets As Integer
            Dim itr As Integer

            Console.WriteLine(oneFile)
            Try
                XlBook = XlApp.Workbooks.Open(oneFile)
                numSheets = XlBook.Sheets.Count
                For itr = 1 To numSheets
                    XlWorksheet = XlBook.Worksheets.Item(itr)
                    XlWorksheet.SaveAs(oneFile & CStr(itr) & ".csv", FileFormat:=XlFileFormat.xlCSV)
                Next
                XlBook.Close()
            Catch
            End Try
        Next

        ' ********************************************************
        '   Columns using sample 2 header
        ' ********************************************************

        'sample2
        directoryName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\xlsx\sample2"
        filename = Directory.GetFiles(directoryName, "*.csv", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Dim sampleFile As StreamReader = My.Computer.FileSystem.OpenTextFileReader(oneFile)
            Dim line1 As String = sampleFile.ReadLine
            Dim line2 As String = sampleFile.ReadLine
            Dim line3 As String = sampleFile.ReadLine
            Dim line4 As String = sampleFile.ReadLine
            Dim line5 As String = sampleFile.ReadLine
            Dim line6 As String = sampleFile.ReadLine
            ' The five header lines are joined with nothing between them, then "OFF," and "dB,"
            ' become "OFF/" and "dB/" so commas inside the RS Boost header do not split it, e.g.
            ' "OFF, 3dB, 6 dB, 1.2 dB, 4.2 dB)" becomes "OFF/ 3dB/ 6 dB/ 1.2 dB/ 4.2 dB)", as in
            ' the text stored under key 48.
            Dim headerColumns2() As String = Split(Replace(Replace(Replace(line2 + line3 + line4 + line5 + line6, vbCrLf, ""), "OFF,", "OFF/"), "dB,", "dB/"), ",")
            Dim row As String
            ' Maps input column index to output column number, both held as strings.
            Dim header As New System.Collections.Specialized.StringDictionary
            ' Keys are tried in numeric order; "NA" and "TBD" keys are skipped. A header cell
            ' matches after trimming and removing its double quotes.
            For sample2key As Integer = 0 To sample2headers.Count - 1
                Dim sample2value As String = sample2headers(sample2key)
                If sample2value = "NA" Or sample2value = "TBD" Then
                Else
                    For idx As Integer = 0 To headerColumns2.Count - 1
                        If Trim(Replace(Replace(headerColumns2(idx), vbCrLf, ""), Chr(34), "")) = sample2value Then
                            Try
                                ' Add throws on a duplicate column index. Because Exit For sits
                                ' inside the Try, a failed Add keeps searching, so a second key
                                ' with the same header text (8 and 22 "eNB OAM VLAN") takes the
                                ' next matching column. Keys are searched in order 0 to 57, so
                                ' the Source key takes the first match and its Target key the next.
                                header.Add(CStr(idx), CStr(sample2key))
                                Exit For
                            Catch
                            End Try
                        End If
                    Next
                End If
            Next
            ' Reads data rows until the end of the stream; each row is split on commas and a
            ' field's position in the split is its input column index.
            Do
                If sampleFile.EndOfStream Then
                    Exit Do
                End If
                row = sampleFile.ReadLine
                Dim Columns() As String = Split(row, ",")
                ' 58 slots, one per output column 0 to 57; a column with no mapped input stays
                ' Nothing and is joined as an empty field.
                Dim newRow(57) As String
                For item As Integer = 0 To Columns.Count - 1
                    If header.ContainsKey(CStr(item)) Then
                        newRow(header(CStr(item))) = Columns(item)
                    End If
                Next
                ' Placeholder columns are filled after the mapped data; for sample2 only keys 55
                ' to 57 hold "TBD".
                For Each key As Object In sample2headers.Keys
                    If sample2headers(key) = "TBD" Then
                        newRow(key) = "TBD"
                    ElseIf sample2headers(key) = "NA" Then
                        newRow(key) = "NA"
                    End If
                Next key

                ' String.Join places the 58 values in output column order, matching the header
                ' line written at the end.
                consolidated.Add(String.Join(",", newRow))
            Loop Until row Is Nothing
            sampleFile.Close()
        Next

        ' ********************************************************
        '   Columns using sample 1 header
        ' ********************************************************

        directoryName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\xlsx\sample1"
        filename = Directory.GetFiles(directoryName, "*.csv", SearchOption.TopDirectoryOnly)
        For Each oneFile As String In filename
            Dim sampleFile As StreamReader = My.Computer.FileSystem.OpenTextFileReader(oneFile)
            Dim line1 As String = sampleFile.ReadLine
            Dim line2 As String = sampleFile.ReadLine
            Dim line3 As String = sampleFile.ReadLine
            Dim headerColumns() As String = Split(Replace(line1 + line2 + line3, vbCrLf, ""), ",")
            Dim row As String
            Dim header As New System.Collections.Specialized.StringDictionary
            ' Unlike the sample2 pass, keys come in the dictionary's own enumeration order, not by
            ' number, and Exit For sits after the Try, so of two keys with the same text
            ' ("SITE-NAME" at 1 and 18, "Diversity" at 44 and 45) only one gets a column; the row
            ' loop below writes both outputs from it.
            For Each sampleKey As Object In sample1headers.Keys
                Dim sampleValue As String = sample1headers(sampleKey)
                If sampleValue = "NA" Or sampleValue = "TBD" Then
                Else
                    For item As Integer = 0 To headerColumns.Count - 1
                        If Trim(Replace(Replace(headerColumns(item), vbCrLf, ""), Chr(34), "")) = sampleValue Then
                            Try
                                header.Add(CStr(item), CStr(sampleKey))
                            Catch
                            End Try
                            Exit For
                        End If
                    Next
                End If
            Next
            Do
                If sampleFile.EndOfStream Then
                    Exit Do
                End If
                row = sampleFile.ReadLine
                Dim Columns() As String = Split(row, ",")
                Dim newRow(57) As String
                For item As Integer = 0 To Columns.Count - 1
                    If header.ContainsKey(CStr(item)) Then
                        ' A column mapped to key 1 or 18 is written to both output columns 1 and
                        ' 18, since only one of the two "SITE-NAME" keys can hold a column.
                        If header(CStr(item)) = "18" Or header(CStr(item)) = "1" Then
                            newRow(1) = Columns(item)
                            newRow(18) = Columns(item)
                        ElseIf header(CStr(item)) = "44" Or header(CStr(item)) = "45" Then   'diversity
                            ' The "Diversity" value, mapped to key 44 or 45, is split into two
                            ' 2-character halves for columns 44 and 45, e.g. "ABCD" gives "AB"
                            ' and "CD"; a value shorter than 3 characters leaves column 45 empty.
                            newRow(44) = Mid(Columns(item), 1, 2)
                            newRow(45) = Mid(Columns(item), 3, 2)
                        Else
                            ' Every other mapped column is copied as is to its output position.
                            newRow(header(CStr(item))) = Columns(item)
                        End If
                    End If
                Next
                ' Fills the sample1 placeholders, e.g. key 3 (FDD/TDD) becomes "TBD" and key 2
                ' (Cascade) becomes "NA".
                For Each key As Object In sample1headers.Keys
                    If sample1headers(key) = "TBD" Then
                        newRow(key) = "TBD"
                    ElseIf sample1headers(key) = "NA" Then
                        newRow(key) = "NA"
                    End If
                Next key

                consolidated.Add(String.Join(",", newRow))
            Loop Until row Is Nothing
            sampleFile.Close()
        Next

        ' The Desktop output file is overwritten, not appended to.
        Try
            Using newCSV As System.IO.StreamWriter = _
     My.Computer.FileSystem.OpenTextFileWriter( _
     My.Computer.FileSystem.SpecialDirectories.Desktop & "\consolidated-XLSX.csv", False)
                ' The header line is a fixed literal whose 58 names follow the output column
                ' numbers 0 to 57, with Source_ and Target_ prefixes on the paired columns 4 to 17
                ' and 18 to 31.
                newCSV.WriteLine(Replace("Market Name,Cascade,FDD/TDD,Sector ID,Source_eNB Name,Source_eNB ID,Source_LSM,Source_Cell ID,Source_eNB OAM VLAN ,Source_eNB OAM VLAN prefix (/30),Source_OAM GW IP,Source_eNB OAM IP,Source_eNB S&B VLAN,Source_eNB S&B VLAN   prefix (/30) ,Source_S&B GW IP  ,Source_eNB S&B IP,Source_BH Port,Source_Cabinet_Type,Target_eNB Name,Target_eNB ID,Target_LSM,Target_Cell ID,Target_eNB OAM VLAN ,Target_eNB OAM VLAN prefix (/30)            ,Target_OAM GW IP ,Target_eNB OAM IP,Target_eNB S&B VLAN,Target_eNB S&B VLAN   prefix (/30) ,Target_S&B GW IP  ,Target_eNB S&B IP,Target_BH Port,Target_Cabinet_Type,TAC(Hex),PCI,RACH,Band,DL Center Freq MHz,UL Center Freq MHz,Bandwidth (MHz),EARFCN_DL,EARFCN_UL,Start EARFCN1,Start EARFCN2,MME IP,Tx Diversity,Rx Diveristy,Tx Path Assignment (AB/CD/ABCD/ABCDEFGH),Attenuation/Path,RS Boost (Option - OFF/3dB/6 dB/1.2 dB/4.2 dB),EAIU_Type,EAIU SN,Expansion Cabinet,RRH Type,RRH subtype,No. of ALD,Electrical Tilt,Output Power (watt),Center Line (Ft)", vbCrLf, ""))
                ' Rows come out in collection order: all sample2 rows, then all sample1 rows.
                For Each row In consolidated
                    newCSV.WriteLine(row)
                Next
            End Using
        Catch ex As Exception
            ' A file that cannot be written is reported and the program ends with exit code 1.
            Console.Error.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try
        End
    End Sub

    ''' <summary>
    ''' Releases a COM reference through Marshal.ReleaseComObject, swallowing any error it raises,
    ''' and forces a garbage collection afterwards in either case.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Fills both dictionaries with keys 0 to 57; each key is an output column number and each
    ''' value is the header text looked up in that folder's CSVs, or "NA" or "TBD" as a literal fill
    ''' value.
    ''' </summary>
    Sub buildHeaders()
        With sample1headers
            ' The sample1 texts differ from the output names, e.g. key 33 "PhyCellId" feeds the
            ' PCI column and key 34 "RSI" feeds RACH.
            .Add(0, "Market (Satalite Location)")   ' 0
            .Add(1, "SITE-NAME")                    ' 1
            .Add(2, "NA")       'Cascade            ' 2
            .Add(3, "TBD")      'FDD/TDD
            .Add(4, "NA")
            .Add(5, "NA")
            .Add(6, "NA")
            .Add(7, "NA")
            .Add(8, "NA")
            .Add(9, "NA")
            .Add(10, "NA")
            .Add(11, "NA")
            .Add(12, "NA")
            .Add(13, "NA")
            .Add(14, "NA")
            .Add(15, "NA")
            .Add(16, "NA")
            .Add(17, "NA")
            .Add(18, "SITE-NAME")                   ' 18
            .Add(19, "eNB ID")                      ' 19
            .Add(20, "LSM Name")                    ' 20
            .Add(21, "Cell/Carrier ID")             ' 21
            .Add(22, "eNB OAM VLAN")                ' 22
            .Add(23, "eNB OAM VLAN prefix (/30)")   ' 23
            .Add(24, "OAM Gateway IP")              ' 24
            .Add(25, "eNB OAM IP")                  ' 25
            .Add(26, "eNB Singalling&Bearer VLAN")  ' 26
            .Add(27, "eNB S&B VLAN  prefix (/30)")  ' 27
            .Add(28, "eNB S&B Gateway IP")          ' 28
            .Add(29, "eNB S&B IP")                  ' 29
            .Add(30, "NA") 'BH Port                 ' 30
            .Add(31, "Cabinet (Indoor/OutDoor)")    ' 31
            .Add(32, "Tracking Area Code (Tac)")    ' 32
            .Add(33, "PhyCellId")                   ' 33
            .Add(34, "RSI")                         '34 start rach  sample 1
            .Add(35, "Frequency")                   ' 35 start band  sample 1
            .Add(36, "NA") 'DL Center Freq MHz      '36
            .Add(37, "NA") 'UL Center Freq MHz      '37
            .Add(38, "TBD")  'Bandwidth (MHz)       '38
            .Add(39, "Down Link Earfcn")            '39 Link earfcn start  Sample1
            .Add(40, "TBD")  'EARFCN_UL             '40
            .Add(41, "TBD")  'Start EARFCN1         '41
            .Add(42, "TBD")  'Start EARFCN2         '42
            .Add(43, "TBD") 'MME IP                 '43
            ' Keys 44 and 45 share one source column; the row loop splits its value into Tx and Rx
            ' halves.
            .Add(44, "Diversity")  'Tx Diversity    '44
            .Add(45, "Diversity")  'Rx Diversity    '45
            .Add(46, "NA") 'Tx Path Assignment (AB/CD/ABCD/ABCDEFGH)  '46
            .Add(47, "NA")  'Attenuation/Path       '47
            .Add(48, "Power Boost") 'RS Boost (Option - OFF/3dB/6 dB/1.2 dB/4.2 dB)     ' 48
            .Add(49, "NA") 'EAIU_Type/Cabinet name ?    '49
            .Add(50, "NA") 'EAIU SN                    '50
            .Add(51, "NA") 'Expansion Cabinet          '51
            .Add(52, "NA") 'RRH Type                   '52
            .Add(53, "NA") 'RRH subtype              '53
            .Add(54, "TBD")  'No. of ALD             '54
            .Add(55, "TBD")  'Electrical Tilt        '55
            .Add(56, "TBD")  'Output Power (watt)    '56
            .Add(57, "TBD")  'Center Line (Ft)        '57
        End With
        ' The sample2 texts mostly equal the output names without the Source_ or Target_ prefix;
        ' key 48 holds the slash form that the header replacement produces.
        With sample2headers
            .Add(0, "Market Name")
            .Add(1, "Cascade")
            .Add(2, "FDD/TDD")
            .Add(3, "Sector ID")
            .Add(4, "eNB Name")
            .Add(5, "Current eNodeBID")
            .Add(6, "Current LSM")
            .Add(7, "Current Cell ID")
            .Add(8, "eNB OAM VLAN")
            .Add(9, "eNB OAM VLAN prefix (/30)")
            .Add(10, "OAM GW IP")
            .Add(11, "eNB OAM IP")
            .Add(12, "eNB S&B VLAN")
            .Add(13, "eNB S&B VLAN  prefix (/30)")
            .Add(14, "S&B GW IP")
            .Add(15, "eNB S&B IP")
            .Add(16, "Current BH Port")
            .Add(17, "Cabinet")
            .Add(18, "CDU 30 eNB Name")
            .Add(19, "New eNB ID CDU30")
            .Add(20, "CDU30 LSM Assignment")
            .Add(21, "Cell ID on CDU30")
            .Add(22, "eNB OAM VLAN")
            .Add(23, "eNB OAM VLAN prefix (/30)")
            .Add(24, "OAM GW IP")
            .Add(25, "eNB OAM IP")
            .Add(26, "eNB S&B VLAN")
            .Add(27, "eNB S&B VLAN  prefix (/30)")
            .Add(28, "S&B GW IP")
            .Add(29, "eNB S&B IP")
            .Add(30, "CDU30 BH Port")
            .Add(31, "Cabinet")
            .Add(32, "TAC(Hex)")
            .Add(33, "PCI")
            .Add(34, "RACH")
            .Add(35, "Band")
            .Add(36, "DL Center Freq MHz")
            .Add(37, "UL Center Freq MHz")
            .Add(38, "Bandwidth (MHz)")
            .Add(39, "EARFCN_DL")
            .Add(40, "EARFCN_UL")
            .Add(41, "Start EARFCN1")
            .Add(42, "Start EARFCN2")
            .Add(43, "MME IP")
            .Add(44, "Tx Diversity")
            .Add(45, "Rx Diveristy")
            .Add(46, "Tx Path Assignment (AB/CD/ABCD/ABCDEFGH)")
            .Add(47, "Attenuation/Path")
            .Add(48, "RS Boost (Option - OFF/ 3dB/ 6 dB/ 1.2 dB/ 4.2 dB)")
            .Add(49, "EAIU_Type")
            .Add(50, "EAIU SN")
            .Add(51, "Expansion Cabinet")
            .Add(52, "RRH Type")
            .Add(53, "RRH subtype")
            .Add(54, "No. of ALD")
            .Add(55, "TBD")
            .Add(56, "TBD")
            .Add(57, "TBD")
        End With
    End Sub

End Module
