Imports System.IO
Public Class Form1

    '***************************************
    '* This software is made to Insert Water
    '* Reflexives with a flood level in to your
    '* Halo Map.
    '***************************************

    Public sbspraw As String  'sbspraw string
    Public sbsprawxml As String  'sbsprawxml string
    Public sbspxml As String  'sbspxml string
    Public sbsp As String  'sbsp string
    Public Assistant As String  'Assistant String
    Public RAssistant As String  'Assistant String
    Public Magic As Integer  'Magic Lengte
    Public HasReflexive As Boolean  'has the Reflexive boolean
    Public Offset As Integer  'Offset integer
    Public WaterReflexoffset As Integer  'Waterdata Reflexive position integer
    Public Size As Integer  'Size integer
    Public SizeOffset  'Size Offset

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Sbsp0 As New OpenFileDialog  'Sbsp0 dialog open
        Sbsp0.Filter = "Entity sbsp file|*.sbsp"  'Sbsp0 filter
        Sbsp0.Title = "Open an Entity Extracted SBSP file."  'Sbsp0 title
        If Sbsp0.ShowDialog = Windows.Forms.DialogResult.OK Then  'if Sbsp0 dialog is done
            TextBox1.Text = Sbsp0.FileName  'textbox1 text is the Sbsp0 filename
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If NumericUpDown1.Text = "" Then Exit Sub  'if numericupdown1 is empty
        If TextBox1.Text = "" Then Exit Sub 'if textbox1 is empty
        sbsp = TextBox1.Text  'sbsp is the textbox1 text
        ' Companion files are found by appending to the full name. Example: "a.sbsp" gives
        ' "a.sbspraw", "a.sbsprawxml" and "a.sbsp.xml".
        sbspraw = TextBox1.Text & "raw"  'sbspraw is the textbox1 text + raw
        sbsprawxml = TextBox1.Text & "rawxml"  'sbsprawxml is the textbox1 text + rawxml
        sbspxml = TextBox1.Text & ".xml"  'sbspxml is the textbox1 text + xml
        Assistant = Application.StartupPath & "\Water Assistant.dll"  'assistant is the Application start path + Water Assistant.dll
        ' Builds the working copy "Water Assistant.dll" from the encoded "WaterAssistant.dll" by
        ' swapping the two hex digits of every byte. It must run before BRT opens that copy below.
        ' The same swap applied twice restores the input.
        Crypt(RAssistant, Assistant)
        If Not File.Exists(sbsp) Then  'if the sbsp file doesn't exist
            MsgBox("The .sbsp Was not found.")  'show msgbox
            Exit Sub  'exit the sub
        End If
        If Not File.Exists(sbspraw) Then  'if the sbspraw file doesn't exist
            MsgBox("The .sbspraw Was not found in the same directory as the .sbsp file.")  'show msgbox
            Exit Sub  'exit the sub
        End If
        If Not File.Exists(sbsprawxml) Then  'if the sbsprawxml file doesn't exist
            MsgBox("The .sbsprawxml Was not found in the same directory as the .sbsp file.")  'show msgbox
            Exit Sub  'exit the sub
        End If
        If Not File.Exists(sbspxml) Then  'if the sbspxml file doesn't exist
            MsgBox("The .sbspxml Was not found in the same directory as the .sbsp file.")  'show msgbox
            Exit Sub  'exit the sub
        End If
        Dim BRT As New BinaryReader(New FileStream(Assistant, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader Assistant
        BRT.BaseStream.Position = 0  'baseststream position 0
        Dim BR As New BinaryReader(New FileStream(sbsp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader sbsp
        BR.BaseStream.Position = 0  'baseststream position 0
        Dim BWX As New BinaryReader(New FileStream(sbspxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader sbspxml
        BWX.BaseStream.Position = 0  'baseststream position 0
        Dim Counter As Integer = 0  'counter = 0
        Dim Cstring As String = ""  'cstring = ""
        Dim Cstring2 As String = ""  'cstring = ""
        Dim Cstring3 As String = ""  'cstring = ""
        Dim xchar As Char  'xchar = char
        Dim byte1 As Byte  'byte1 = byte
        Dim Readb As Long  'readb = long
        Dim Cache As Integer = 0  'Cache = 0
        ' Counts spaces in the start of sbspxml. After the 3rd, 4th and 5th space it skips a fixed
        ' 8, 6 and 7 bytes and reads up to the next double quote (34). This reads Offset, Size and
        ' Magic in that order. The header text before these values must keep its exact layout.
        Try  'try
            Do Until Cache > 99999  'Cache is high as 99999
                ' If fewer than five spaces exist, ReadChar raises EndOfStreamException at the end of
                ' the file.
                xchar = BWX.ReadChar()  'xchar is the next char
                If xchar = Chr(32) Then  'if xchar is a space
                    Counter += 1  'counter + 1
                    If Counter = 5 Then  'if counter = 5
                        BWX.BaseStream.Position += 7  'basestream position + 7

                        For Cache1 As Integer = 0 To 9999999  'Cache is high as 9999999
                            ' ReadChar is only used to collect the character. Stepping back and
                            ' re-reading with ReadByte moves exactly one byte and tests for the quote,
                            ' which assumes single-byte ASCII text.
                            xchar = BWX.ReadChar()  'xchar is the next char
                            BWX.BaseStream.Position -= 1  'basestream position - 1
                            byte1 = BWX.ReadByte()  'byte1 is the next byte
                            If byte1 = 34 Then Exit For  'If byte1 is 34 then exit for
                            Cstring += xchar  'add char to string
                        Next Cache1  'next cache1
                        Exit Do

                    ElseIf Counter = 4 Then  'if counter = 4
                        BWX.BaseStream.Position += 6  'basestream position + 6
                        ' Byte position of the Size value in sbspxml. It is reused below, where the new
                        ' size is written.
                        SizeOffset = BWX.BaseStream.Position
                        For Cache2 As Integer = 0 To 999999  'Cache is high as 999999
                            xchar = BWX.ReadChar()  'xchar is the next char
                            BWX.BaseStream.Position -= 1  'basestream position - 1
                            byte1 = BWX.ReadByte()  'byte1 is the next byte
                            If byte1 = 34 Then Exit For  'If byte1 is 34 then exit for
                            Cstring3 += xchar  'add char to string
                        Next Cache2  'next cache2

                    End If
                    If Counter = 3 Then  'if counter = 3
                        BWX.BaseStream.Position += 8  'basestream position + 8
                        For Cache3 As Integer = 0 To 9999999  'Cache is high as 9999999
                            xchar = BWX.ReadChar()  'xchar is the next char
                            BWX.BaseStream.Position -= 1  'basestream position - 1
                            byte1 = BWX.ReadByte()  'byte1 is the next byte
                            If byte1 = 34 Then Exit For  'If byte1 is 34 then exit for
                            Cstring2 += xchar  'add char to string
                        Next Cache3  'next cache3

                    End If
                End If
                Cache += 1  'cache + 1
            Loop  'loop
        Catch ex As EndOfStreamException  'the header ended before its values
            ' The three readers are closed and the decoded copy removed before the error is
            ' raised again.
            BRT.Close()  'closed reader
            BR.Close()  'closed reader
            BWX.Close()  'closed reader
            File.Delete(Assistant)  'kill assistant
            Throw  'raise it again
        End Try  'end try

        Magic = ConvertTextToInteger(Cstring)  'ConvertTextToInteger(Cstring) is magic number
        Offset = ConvertTextToInteger(Cstring2)  'covertTextToInteger(Cstring2) is offset
        Size = ConvertTextToInteger(Cstring3)  'covertTextToInteger(Cstring3) is size
        BWX.Close()  'closed reader

        ' A non-zero Int32 at &H224 counts as an existing block.
        BR.BaseStream.Position = &H224  'baseststream position is &H224
        If BR.ReadInt32 = 0 Then  'if filepointer is 0
            HasReflexive = False  'has reflexive = false
        Else
            HasReflexive = True  'has reflexive = true
        End If
        ' BR is closed first, so the writer opened next is the only stream on sbsp.
        BR.Close()  'closed reader
        Dim BW As New BinaryWriter(New FileStream(sbsp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbsp
        BRT.BaseStream.Position = 0  'baseststream position 0
        ' HasReflexive is always False from here on, so a new block is appended every run.
        HasReflexive = False  ' now there is always a new reflexive
        If HasReflexive = True Then  'if has reflexive is true

            Dim BR1XML As New BinaryReader(New FileStream(sbspxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader sbspxml
            BR1XML.BaseStream.Position = 0  'baseststream position 0
            Dim Cache1xml As Integer = 0  'Cache1xml = 0
            Dim Cache2xml As Integer = 0  'Cache2xml = 0
            Dim XmlStart As Integer = 0  'XmlStart = 0
            Dim BYTEX As Byte  'BYTEX = Byte
            For Cache1xml = 0 To FileLen(sbspxml) - 1  'Cache1xml is high as filelen(sbspxml) -1
                Cache2xml = 0  'cache2xml = 0
                BYTEX = BR1XML.ReadByte  'bytex = next byte
                If BYTEX = &H22 Then  'if bytex = 34
                    Cache2xml += 1  'cache2xml + 1
                    BYTEX = BR1XML.ReadByte  'bytex = next byte
                    If BYTEX = &H35 Then  'if bytex = 53
                        Cache2xml += 1  'cache2xml + 1
                        BYTEX = BR1XML.ReadByte  'bytex = next byte
                        If BYTEX = &H34 Then  'if bytex = 52
                            Cache2xml += 1  'cache2xml + 1
                            BYTEX = BR1XML.ReadByte  'bytex = next byte
                            If BYTEX = &H38 Then  'if bytex = 56
                                Cache2xml += 1  'cache2xml + 1
                                BYTEX = BR1XML.ReadByte  'bytex = next byte
                                If BYTEX = &H22 Then  'if bytex = 34
                                    Cache2xml += 1  'cache2xml + 1
                                    XmlStart = (BR1XML.BaseStream.Position - Cache2xml - 45)  'xmlstart is the filepointer position of br1xml -cache2xml -45
                                    Exit For  'exit for
                                End If  'end if
                            End If  'end if  
                        End If  'end if
                    End If  'end if
                End If  'end if
                BR1XML.BaseStream.Position -= (Cache2xml + 1)  'br1xml filepointer position - (cache2xml + 1)
            Next  'next

            BR1XML.BaseStream.Position = XmlStart  'br1xml filepointer position is xmlstart
            Dim Cache4xml As Integer = 0  'cache4xml = 0
            Dim Cache5xml As Integer = 0  'cache5xml = 0
            Dim CHAR1XML As Char  'char1xml is a char
            For Cache4xml = 0 To (FileLen(sbspxml) - 1)  'cache4xml is high as (filelen(sbspxml) -1)
                CHAR1XML = BR1XML.ReadChar  'char1xml is the next char
                Cache5xml += 1  'cache5xml +1
                If CHAR1XML = ">" Then  'if char1xml = >
                    Exit For  'exit for
                End If  'end if
            Next  'next
            BR1XML.Close()  'closed reader
            Delete(XmlStart, Cache5xml, sbspxml)  'delete function(xmlstart, cache5xml, sbspxml)
            HasReflexive = False  'has reflexive = false
        End If

        If Not HasReflexive Then  'if there is no reflexive
            ' The new block starts at the old end of sbsp, so WaterReflexoffset is the file
            ' position of its first byte.
            BW.BaseStream.Position = BW.BaseStream.Length  'basestream position = basestream length
            WaterReflexoffset = BW.BaseStream.Position  'position = basestream position
            ' Turns the file position into an address by adding Magic and Offset. &HAC is the
            ' offset inside the new block that this pointer targets.
            Readb = WaterReflexoffset + &HAC  'readb = waterreflexiveoffset + &Hac
            Readb += Magic  'readb + magic
            Readb += Offset  'readb + offset
            BW.Write(BRT.ReadBytes(&HDC))  'write the first &HDC bytes
            ' After writing &HDC bytes, going back &HB8 lands at block start + &H24. Readb is a
            ' Long, so 8 bytes are written there.
            BW.BaseStream.Position -= &HB8  'basestream position - B8
            BW.Write(Readb)  'write readb
            Dim FloodLevel As Single = NumericUpDown1.Value  'floodlevel = numericupdown1.value
            ' The flood level is written as a 4-byte Single at block start + &H84. The Decimal
            ' from the control is narrowed to Single.
            BW.BaseStream.Position = WaterReflexoffset + &H84  'basestream position = position + &H84
            BW.Write(FloodLevel)  'write floodlevel
            ' Sets the Int32 count at &H224 to 1. The 8-byte Long that follows, at &H228, points
            ' at the block start. Example: block at &H1000 gives &H1000 + Magic + Offset.
            BW.BaseStream.Position = &H224  'basestream position = &H224
            Dim WRone As Integer = 1  'wrone  = 1
            BW.Write(WRone)  'write wrone
            ' This local Size shadows the field, starts at 0, and is only used for padding.
            Dim Size As Integer  'size is an integer
            Dim BlockPointer As Long = WaterReflexoffset + Magic  'blockpointer = reflexiveoffset + magic
            BlockPointer += Offset  'blockpointer + offset
            BW.Write(BlockPointer)  'write blockpointer
            BW.Close()  'closed writer
            Dim SizeDifference As Integer = FileLen(sbsp) 'integer for size
            Dim SD As Integer = 4096  'the integer SD is 4096
            Dim Point As Integer = 1  'point is 1
            ' Size steps through 4096, 8192, … until it is strictly above the file length. A
            ' length of 10000 is padded by 2288 up to 12288. A length of exactly 8192 gets a full
            ' extra 4096.
            For Tries = 0 To 99999  'tries is high as 99999
                If Size > FileLen(sbsp) Then  'if size is bigger than filelen(sbsp)
                    SizeDifference = Size - FileLen(sbsp)  'size difference = size - filelen(sbsp)
                    Exit For  'exit for
                Else  'or else
                    Size = SD * Point  'size is sd * point
                    Point += 1  'point + 1
                End If  'end if
            Next  'next

            ' Inserting at the end of the file appends SizeDifference zero bytes.
            Insert(FileLen(sbsp), SizeDifference, sbsp)  'insert length, sizedifference, sbsp
            ' Opens 827 zero bytes just before the last 9 bytes of sbspxml. They are filled with
            ' template text right below.
            Insert(FileLen(sbspxml) - 9, 827, sbspxml)  'insert positie van einde file zonder 9 tot het einde

            Dim BWXML2 As New BinaryWriter(New FileStream(sbspxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbspxml
            BWXML2.BaseStream.Position = BWXML2.BaseStream.Length - 9 - 827  'baseststream position is basestream length -9-827
            BRT.BaseStream.Position = &HDC  'basestream position = &hdc
            BWXML2.Write(BRT.ReadBytes(827))  'write the readbytes
            BWXML2.Close()  'closed writer
            ' Each value becomes its decimal text and only its digit count is kept, so each gap
            ' matches the number written into it. Example: offset 99990 has 5 digits, while 99990
            ' + &HAC = 100162 has 6.
            Dim WR As String = WaterReflexoffset  'wr is waterreflexiveoffset
            Dim TALlast8 As Integer  'last8 is an integer
            TALlast8 = WR.Length  'last8 is wr.length
            Dim TALLast3 As Integer  'last3 is an integer
            Dim TALlast7 As Integer  'last7 is an integer
            Dim TALLast2 As Integer  'last2 is an integer
            Dim TALLast1 As Integer  'last1 is an integer
            WR = WaterReflexoffset + &HAC 'wr is waterreflexiveoffset + &Hac
            TALLast1 = WR.Length  'last1 is wr.length
            WR = WaterReflexoffset + 4  'wr is waterreflexiveoffset +4
            TALLast2 = WR.Length  'last2 is wr.length
            WR = WaterReflexoffset + &H20  'wr is waterreflexiveoffset + &H20
            TALLast7 = WR.Length  'last7 is wr.length
            WR = WaterReflexoffset + &H28  'wr is waterreflexiveoffset + &H28
            TALLast3 = WR.Length  'last3 is wr.length

            Dim Tmp As String = Application.StartupPath & "\tmp.tmp"  'tmp = start path + tmp.tmp
            ' The gaps are inserted from the farthest point (&H2DD before the tail) to the nearest
            ' (&H8A). Each later gap lies after the earlier ones, so its distance from the end is
            ' still valid when FileLen is read again.
            Insert(FileLen(sbspxml) - 9 - &H2DD, TALlast8, sbspxml)  'insert
            Insert(FileLen(sbspxml) - 9 - &H22D, TALLast2, sbspxml)  'insert
            Insert(FileLen(sbspxml) - 9 - &H168, TALLast7, sbspxml)  'insert
            Insert(FileLen(sbspxml) - 9 - &H13B, TALLast1, sbspxml)  'insert
            Insert(FileLen(sbspxml) - 9 - &H8A, TALlast3, sbspxml)  'insert
            Dim BWTMP As New BinaryWriter(New FileStream(Tmp, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer tmp
            BWTMP.BaseStream.Position = 0  'baseststream position is 0
            Dim BWTMPW As String = WaterReflexoffset + &H28  'bwtmpw is waterreflexiveoffset + &H28
            BWTMP.Write(BWTMPW)  'write bwtmpw
            BWTMPW = WaterReflexoffset + &HAC  'bwtmpw is waterreflexiveoffset + &Hac
            BWTMP.Write(BWTMPW)  'write bwtmpw
            BWTMPW = WaterReflexoffset + &H20  'bwtmpw is waterreflexiveoffset + &H20
            BWTMP.Write(BWTMPW)  'write bwtmpw
            BWTMPW = WaterReflexoffset + 4  'bwtmpw is waterreflexiveoffset +4
            BWTMP.Write(BWTMPW)  'write bwtmpw
            BWTMPW = WaterReflexoffset  'bwtmpw is waterreflexiveoffset
            BWTMP.Write(BWTMPW)  'write bwtmpw
            BWTMP.Close()  'closed writer
            Dim BRTMP As New BinaryReader(New FileStream(Tmp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader tmp
            ' BinaryWriter.Write(String) puts a one-byte length before each string. Position 1
            ' skips the first prefix, and each "+= 1" below skips the next one. The strings are
            ' read back in the order they were written: +&H28, +&HAC, +&H20, +4, +0.
            BRTMP.BaseStream.Position = 1  'baseststream position is 1

            Dim BWXML3 As New BinaryWriter(New FileStream(sbspxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbspxml
            ' Each gap start is its original distance plus the lengths of all gaps inserted after
            ' it. Here only TALlast3 lies after the &H8A gap.
            BWXML3.BaseStream.Position = FileLen(sbspxml) - 9 - &H8A - TALlast3  'baseststream position is filelen(sbspxml)-9-&H8A-talLast3
            BWXML3.Write(BRTMP.ReadBytes(TALlast3))  'write readbytes(talLast3)
            BWXML3.BaseStream.Position = FileLen(sbspxml) - 9 - &H13B - TALlast3 - TALLast1  'baseststream position is filelen(sbspxml)-9-&H13B-talLast3-talLast1
            BRTMP.BaseStream.Position += 1  'baseststream position +1
            BWXML3.Write(BRTMP.ReadBytes(TALLast1))  'write readbytes(talLast1)
            BRTMP.BaseStream.Position += 1  'baseststream position +1
            BWXML3.BaseStream.Position = FileLen(sbspxml) - 9 - &H168 - TALLast7 - TALlast3 - TALLast1  'baseststream position is filelen(sbspxml)-9-&H168-talLast7-talLast3-talLast1
            BWXML3.Write(BRTMP.ReadBytes(TALLast7))  'write readbytes(talLast7)
            BWXML3.BaseStream.Position = FileLen(sbspxml) - 9 - &H22D - TALLast2 - TALLast7 - TALlast3 - TALLast1  'baseststream position is filelen(sbspxml)-9-&H22D-TalLast2-talLast7-talLast3-talLast1
            BRTMP.BaseStream.Position += 1  'baseststream position +1
            BWXML3.Write(BRTMP.ReadBytes(TALLast2))  'write readbytes(talLast2)
            BRTMP.BaseStream.Position += 1  'baseststream position +1
            BWXML3.BaseStream.Position = FileLen(sbspxml) - 9 - &H2DD - TALlast8 - TALLast2 - TALLast7 - TALlast3 - TALLast1 'baseststream position is filelen(sbspxml)-9-&H2DD-TalLast8-TalLast2-talLast7-talLast3-talLast1
            BWXML3.Write(BRTMP.ReadBytes(TALlast8))  'write readbytes(talLast8)
            BWXML3.Close()  'closed writer
            BRTMP.Close()  'closed reader

            If File.Exists(Tmp) Then  'if file exists tmp
                File.Delete(Tmp)  'kill tmp
            End If  'end if

            Dim BWRAW As New BinaryWriter(New FileStream(sbspraw, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbspraw
            BWRAW.BaseStream.Position = BWRAW.BaseStream.Length  'baseststream position is baseststream length
            ' The old raw length, which is the offset of the raw data appended next.
            Dim SizeWR As Integer = BWRAW.BaseStream.Position  'sizewr is basestream position
            ' &H417 = &HDC + 827, the point where the XML read above stopped. The template is laid
            ' out as &HDC sbsp bytes, then 827 sbspxml bytes, then 70876 raw bytes, then &H84
            ' sbsprawxml bytes.
            BRT.BaseStream.Position = &H417  'basestream position is &H417
            BWRAW.Write(BRT.ReadBytes(70876))  'write 70876 bytes
            BWRAW.Close()  'closed writer

            Dim BRRAWXML As New BinaryReader(New FileStream(sbsprawxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader sbsprawxml
            BRRAWXML.BaseStream.Position = 0  'baseststream position is 0
            Dim CacherawXML As Integer = 0  'cacherxml = 0
            Dim ChunkCountText As String = ""  'chunkcounttext is a string empty
            Dim XChar2 As Char  'xchar2 is a char
            Dim DataStart As Integer  'datastart is an integer
            ' The value after the 4th space of sbsprawxml, 15 bytes on, is read up to a quote. It
            ' is limited to 16 characters, and DataStart marks its first digit.
            For Cache9 = 0 To 99999  'cache9 is high as 99999
                XChar2 = BRRAWXML.ReadChar()  'xchar2 is readchar()
                If XChar2 = Chr(32) Then  'if xchar2 is a space
                    CacherawXML += 1  'cacherxml + 1
                    If CacherawXML = 4 Then  'if cacherawxml is 4
                        BRRAWXML.BaseStream.Position += 15
                        DataStart = BRRAWXML.BaseStream.Position  'dataStart is basestream position
                        For Cache10 = 0 To 15
                            XChar2 = BRRAWXML.ReadChar()  'xchar2 is the next char
                            BRRAWXML.BaseStream.Position -= 1  'basestream position -= 1
                            byte1 = BRRAWXML.ReadByte()  'byte1 is the next byte
                            If byte1 = 34 Then Exit For  'if the next byte is 34, exit for
                            ChunkCountText += XChar2  'chunkcounttext + xchar2
                        Next  'next
                        Exit For  'exit for
                    End If  'end if
                End If  'end if
            Next Cache9  'next

            BRRAWXML.Close()  'closed reader
            Dim ChunkCount As Integer = ConvertTextToInteger(ChunkCountText)  'chunkcount = converttextinteger(chunkcounttext)

            Dim BWTMPCOUNT As New BinaryWriter(New FileStream(Tmp, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer Tmp
            BWTMPCOUNT.BaseStream.Position = 0  'baseststream position is 0
            ' Written through the temp file to get the digits without the length prefix, which
            ' position 1 then skips.
            BWTMPCOUNT.Write(Convert.ToString(ChunkCount + 1))  'write convert.tostring(chunkcount+1)

            BWTMPCOUNT.Close()  'closed writer
            Dim BRTMPCOUNT As New BinaryReader(New FileStream(Tmp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader Tmp
            BRTMPCOUNT.BaseStream.Position = 1  'baseststream position is 1

            ' When the new number has more digits, a byte is inserted first so the following quote
            ' is not overwritten. Example: 99 becoming 100 inserts 1 byte.
            If Convert.ToString(ChunkCount + 1).Length > Convert.ToString(ChunkCount).Length Then  'if convert.tostring(chunkcount+1).length is bigger than convert.tostring(chunkcount).length
                Insert(DataStart, Convert.ToString(ChunkCount + 1).Length - Convert.ToString(ChunkCount).Length, sbsprawxml)  'insert dataStart, convert.tostring(chunkcount+1).length - convert.tostring(chunkcount).length, sbsprawxml
            End If  'end if

            Dim BWRAWXML As New BinaryWriter(New FileStream(sbsprawxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbsprawxml
            BWRAWXML.BaseStream.Position = DataStart  'baseststream position is dataStart
            ' The temp file length minus its one-byte prefix is the digit count of the new value.
            BWRAWXML.Write(BRTMPCOUNT.ReadBytes(FileLen(Tmp) - 1))  'write readbytes(filelen(tmp)-1)
            BRTMPCOUNT.Close()  'closed reader
            If File.Exists(Tmp) Then  'If file exists tmp
                File.Delete(Tmp)  'kill tmp
            End If  'end if

            BWRAWXML.Close()  'closed writer
            ' Opens &H84 bytes just before the last &HC bytes. &H84 + &HC = &H90 is why the write
            ' below starts at FileLen - &H90.
            Insert(FileLen(sbsprawxml) - &HC, &H84, sbsprawxml)  'insert filelen(sbsprawxml)-&HC, &H84, sbsprawxml
            Dim BWRAWXML2 As New BinaryWriter(New FileStream(sbsprawxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbsprawxml
            BWRAWXML2.BaseStream.Position = FileLen(sbsprawxml) - &H90  'baseststream positin is filelen(sbsprawxml)-&H90
            ' BRT is not repositioned here. Reading continues right after the 70876 bytes read
            ' above, at &H417 + 70876 = 71923.
            BWRAWXML2.Write(BRT.ReadBytes(&H84))  'write readbytes(&H84)
            BWRAWXML2.Close()  'closed writer
            ' Three gaps, inserted farthest first as in sbspxml. The last one is always 8 bytes.
            Insert(FileLen(sbsprawxml) - &H5C, Convert.ToString(WaterReflexoffset + &H10).Length, sbsprawxml)  'insert filelen(sbsprawxml-&H5C, convert.tostring(waterreflexiveoffset + &H10).length), sbsprawxml
            Insert(FileLen(sbsprawxml) - &H39, Convert.ToString(SizeWR).Length, sbsprawxml)  'insert filelen(sbsprawxml-&H39, convert.tostring(sizewr).length), sbsprawxml
            Insert(FileLen(sbsprawxml) - &H27, &H8, sbsprawxml)  'insert filelen(sbsprawxml)-&H27, &H8, sbsprawxml

            Dim BWTMPRAW As New BinaryWriter(New FileStream(Tmp, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer tmp
            ' Start of the &H5C gap after the two nearer gaps (the SizeWR digits and 8 bytes) were
            ' inserted behind it.
            Dim BlockOffsetFromEnd As Integer = &H5C + Convert.ToString(WaterReflexoffset + &H10).Length + Convert.ToString(SizeWR).Length + &H8  'blockoffsetfromend is &H5C + Convert.ToString(WaterReflexoffset + &H10).Length + Convert.ToString(SizeWR).Length + &H8
            BWTMPRAW.BaseStream.Position = 0  'baseststream position is 0
            BWTMPRAW.Write(Convert.ToString(WaterReflexoffset + &H10))  'write convert.tostring(waterreflexivoffset+&H10)
            BWTMPRAW.Write(Convert.ToString(SizeWR))  'write convert.tostring(sizewr)

            BWTMPRAW.Write("99999999")  'write 99999999
            BWTMPRAW.Close()  'closed writer
            Dim BRTMPRAW As New BinaryReader(New FileStream(Tmp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader tmp
            BRTMPRAW.BaseStream.Position = 1  'baseststream position is 1

            Dim BWRAWXML3 As New BinaryWriter(New FileStream(sbsprawxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbsprawxml
            BWRAWXML3.BaseStream.Position = BWRAWXML3.BaseStream.Length - BlockOffsetFromEnd  ' baseststream position is basestream length - blockoffsetfromend
            BWRAWXML3.Write(BRTMPRAW.ReadBytes(Convert.ToString(WaterReflexoffset + &H10).Length))  'write brtmpraw.readbytes(convert.tostring(waterreflexiveoffset + &H10).length)
            ' Start of the &H39 gap. Only the 8-byte gap lies after it.
            Dim RawOffsetFromEnd As Integer = &H39 + Convert.ToString(SizeWR).Length + &H8  'rawoffsetfromend is &H39 + Convert.ToString(sizewr).length + &H8
            BWRAWXML3.BaseStream.Position = BWRAWXML3.BaseStream.Length - RawOffsetFromEnd 'baseststream potion is basestream length - rawoffsetfromend
            BRTMPRAW.BaseStream.Position += 1
            BWRAWXML3.Write(BRTMPRAW.ReadBytes(Convert.ToString(SizeWR).Length))  ' write brtmpraw.readbytes(convert.tostring(sizewr).length)
            Dim NinesFromEnd As Integer = &H2F  'ninesfromend is &H2F
            BRTMPRAW.BaseStream.Position += 1
            ' &H2F = &H27 + 8, the start of the 8-byte gap. &H39 is the ASCII code of "9", so the
            ' loop writes the text 99999999.
            BWRAWXML3.BaseStream.Position = BWRAWXML3.BaseStream.Length - NinesFromEnd 'baseststream position is basestream length - ninesfromend
            Dim Nine As Byte = &H39  'nine is a byte = &H39
            For Digit = 0 To 7  'digit is high as 7
                BWRAWXML3.Write(Nine)  'write nine
            Next  'next
            ' When the padded length has more digits than the old Size value (Cstring3), the
            ' extra bytes are opened at SizeOffset so the quote after the value is kept.
            Insert(SizeOffset, Convert.ToString(FileLen(sbsp)).Length - Cstring3.Length, sbspxml)  'insert sizeoffset, the extra digits, sbspxml

            Dim BWXML4 As New BinaryWriter(New FileStream(sbspxml, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer sbspxml
            BWXML4.BaseStream.Position = SizeOffset  'baseststream position = sizeoffset

            BRTMPRAW.Close()  'closed reader
            If File.Exists(Tmp) Then  'If file exists tmp
                File.Delete(Tmp)  'kill tmp
            End If  'end if

            Dim BWTMPMOV As New BinaryWriter(New FileStream(Tmp, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'Writer tmp
            BWTMPMOV.BaseStream.Position = 0  'baseststream position is 0
            ' Taken after the padding insert, so the recorded size is the padded length of sbsp.
            BWTMPMOV.Write(Convert.ToString(FileLen(sbsp)))  'write convert.tostring(filelen(sbsp))

            BWTMPMOV.Close()  'closed writer
            Dim BRSipMOV As New BinaryReader(New FileStream(Tmp, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'Reader tmp
            BRSipMOV.BaseStream.Position = 1  'baseststream position is 1
            BWXML4.Write(BRSipMOV.ReadBytes(Convert.ToString(FileLen(sbsp)).Length))  ' write brsipmov.readbytes(convert.tostring(filelen(sbsp)).length)
            BWXML4.Close()  'closed writer
            BRSipMOV.Close()  'closed reader
            If File.Exists(Tmp) Then  'If file exists tmp
                File.Delete(Tmp)  'kill tmp
            End If  'end if

            BWRAWXML3.Close()  'closed writer
            ' BRT must be closed before the delete below. The stream was opened without
            ' FileShare.Delete, so File.Delete raises an IOException while it is open.
            BRT.Close()  'closed reader
            If File.Exists(Tmp & "3") Then  'If file exists tmp + 3
                File.Delete(Tmp & "3")  'kill tmp + 3
            End If  'end if

            ' Removes the decoded copy, leaving only the encoded WaterAssistant.dll.
            If File.Exists(Assistant) Then  'if assistant exists
                File.Delete(Assistant)  'kill assistant
            End If  'end if

            MsgBox("Done.")  'msgbox done

            ' Restarting clears all public fields before the next run.
            Application.Restart()  'restart application
        End If  'end if

    End Sub

    ''' <summary>
    ''' Parses text as a number of the current culture into a NumericUpDown, clamped to
    ''' ±999999999999999999; text that is not a number gives 0. The result is returned as Object
    ''' holding a Long, and callers storing it in an Integer raise OverflowException above 2147483647.
    ''' </summary>
    Function ConvertTextToInteger(ByVal text As String)  'create function called converttextinteger

        Dim oNumbers As Long = 0  'onumbers is a long
        Dim Input As New NumericUpDown  'create input numericupdown object
        Input.Maximum = +999999999999999999  'input.maximum is 999999999999999999
        Input.Minimum = -999999999999999999  'input.minimum is -999999999999999999
        Dim Parsed As Decimal  'parsed is a decimal
        If Decimal.TryParse(text, Parsed) Then Input.Value = Math.Min(Math.Max(Parsed, Input.Minimum), Input.Maximum)  'input.value is the number in text, clamped
        oNumbers = Convert.ToInt64(Input.Value)  'onumbers = convert.toint64 input.value
        Input.Dispose()  'disposed input

        Return oNumbers  'now u got an number instead of contained char numbers example:'7000000000000' will be good
    End Function  'end function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RAssistant = Application.StartupPath & "\WaterAssistant.dll"  'Rassistant is the Application startup path + \WaterAssistant.dll
        If Not File.Exists(RAssistant) Then  'if there is no water assistant
            MsgBox("Water Assistant.dll was not found in the same directory of this program. This program must shut down.")
            Application.Exit()  'closes the program
        End If  'end if
    End Sub  'end sub

    ''' <summary>
    ''' Opens Amount zero bytes at Offset, moving the rest of the file back. The whole tail is held
    ''' in memory. Offset = FileLen appends, and Amount 0 or below leaves the content unchanged.
    ''' </summary>
    Sub Insert(ByVal Offset As Integer, ByVal Amount As Integer, ByVal Filen As String)  'create sub insert (byval offset as integer, byval amount as integer, byval filen as string)
        Dim SubCache(FileLen(Filen) - Offset) As Byte  'create subcache(filelen(filen)-offset)
        Dim BRSub As New BinaryReader(New FileStream(Filen, FileMode.Open, FileAccess.Read, FileShare.Read))  'created br sub reader file readonly
        BRSub.BaseStream.Position = Offset  'baseststream position is offset
        Dim Roof As Integer = FileLen(Filen) - Offset  'roof is an integer filelen(filen) - offset
        SubCache = BRSub.ReadBytes(Roof)  'now every byte till the end of the file is inside subcache
        BRSub.Close()  'finished reading
        Dim BWSub As New BinaryWriter(New FileStream(Filen, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))  'create bwsub writer file
        Dim Insert As Byte = 0  'insert is a byte = the value of 0
        BWSub.BaseStream.Position = Offset  'calculate the where the 00 writing code needs to start
        For XT = 0 To Amount - 1  'xt is high as amount - 1
            BWSub.Write(Insert)  'write insert
        Next  'next
        BWSub.Write(SubCache)  'write subcache
        BWSub.Close()  'closed writer
    End Sub  'end sub

    ''' <summary>
    ''' Removes Amount bytes at Offset by rebuilding the file. The file is deleted before the
    ''' rewrite, so its content exists only in memory until the writes finish.
    ''' </summary>
    Sub Delete(ByVal Offset As Integer, ByVal Amount As Integer, ByVal Filen As String)  'create sub delete (byval offset as integer, byval amount as integer, byval filen as string)
        Dim SubCache2(FileLen(Filen) - Offset) As Byte  'create subcache2(filelen(filen)-offset)
        Dim SubCache3(Offset) As Byte  'create subcache3(offset)
        Dim BrSub2 As New BinaryReader(New FileStream(Filen, FileMode.Open, FileAccess.Read, FileShare.Read))  'create br sub2 reader file readonly
        BrSub2.BaseStream.Position = 0  'baseststream position is 0
        Dim End1 As Integer  'end1 is an integer
        Dim End2 As Integer = Offset + Amount  'end2 is an integer offset + amount
        End1 = (FileLen(Filen) - End2)  ' end1 is filelen(filen) - end2
        SubCache3 = BrSub2.ReadBytes(Offset)  ' now subcache3 has all bytes from beginning until the buggy part begins
        BrSub2.BaseStream.Position = Offset + Amount  'basestream position is offset + amount
        SubCache2 = BrSub2.ReadBytes(End1)  'now subcache2 has all data from the offset+amount
        BrSub2.Close()  'closed reader
        File.Delete(Filen)  'kill filen
        Dim BWSub2 As New BinaryWriter(New FileStream(Filen, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'create bwsub2 2 writer file
        BWSub2.BaseStream.Position = 0  ' baseststream position is 0
        BWSub2.Write(SubCache3)  'write subcache3
        BWSub2.Write(SubCache2)  'write subcache2
        BWSub2.Close()  'closed writer
    End Sub  'end sub

    ''' <summary>
    ''' Writes the nibble-swapped bytes of Original into Save. The whole file is read into memory.
    ''' </summary>
    Sub Crypt(ByVal Original As String, ByVal Save As String)  'create sub crypt(byval original as string, byval save as string)

        Dim CrypterCache(FileLen(Original) - 1) As Byte  'create crypterCache (filelen(original) -1)
        Dim BRWC As New BinaryReader(New FileStream(Original, FileMode.Open, FileAccess.Read, FileShare.Read))  'create br wc reader file read only
        Dim BWWC As New BinaryWriter(New FileStream(Save, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))  'create bw wc writer file

        BRWC.BaseStream.Position = 0  'baseststream position is 0
        BWWC.BaseStream.Position = 0  'baseststream position is 0
        CrypterCache = BRWC.ReadBytes(FileLen(Original))  ' crypter cache the readbytes filelen(original)
        For CC = 0 To CrypterCache.Length - 1  'cc is high as crypter cache.length
            BWWC.Write(reversebyte(CrypterCache(CC)))  'write reversebyte(cryptercache(cc))
        Next  'next 

        BWWC.Close()  'closed writer
        BRWC.Close()  'closed reader
    End Sub  'end sub

    Private Function HexToDec(ByVal HexStr As String) As Double  'create function hextodec(byval hexstr as string) as a double
        ' Val of "&H" plus two hex digits gives 0 to 255 as a Double, narrowed to Byte by the
        ' caller.
        HexToDec = Val("&H" + HexStr)  'hextodec is val (the text &H + hexstr)
    End Function  'end function

    Private Function reversebyte(ByVal ByteT As Byte) As Byte  'create function reversebyte (byval byteT) as a byte
        ' Swaps the high and low hex digit of a byte. Example: &H3C gives "3C", reversed to "C3",
        ' which is 195. The "00" padding keeps single-digit values two wide, so &H05 becomes &H50.
        reversebyte = HexToDec(StrReverse(Microsoft.VisualBasic.Strings.Right("00" & Hex(ByteT), 2)))  'reversebyte is the hextodec(strreverse(right("00" & hex(bytet), 2))
    End Function  'end function

End Class
