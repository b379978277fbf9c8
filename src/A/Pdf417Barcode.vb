' Turns text or bytes into PDF417 codewords and draws the symbol as vertical lines on a
' GraphicsWrapper. Initialize loads the text compaction table, the error correction coefficient
' tables and three cluster pattern tables, then sets the defaults. Render builds an optional Macro
' PDF417 control block from the segment and file properties and passes the input to ByteCompact,
' NumericCompact or TextCompactSegment according to Mode. Each encoder sizes the symbol, sets
' rowCount, pads and calls AddErrorCorrection, and Render then draws row by row through
' DrawPattern and DrawModule, which share xPos. Segmented output depends on segmentStarts: each
' encoding run stores where the next segment begins, so segments must be encoded in order, as
' CountSegments does.
Imports System.Drawing
Imports System.Math
Namespace A
Public Class Pdf417Barcode

    ''' <summary>
    ''' Chooses which encoder Render calls: ByteCompact, TextCompactSegment or NumericCompact.
    ''' </summary>
    Public Enum CompactionType
        ByteCompaction
        TextCompaction
        NumericCompaction
    End Enum

#Region "Constants"

    ''' <summary>
    ''' Bit mask of the pattern that opens every row; Render turns it into a width string with
    ''' ToRunLengths before drawing.
    ''' </summary>
    Private Const StartPattern As Integer = &H1FEA8
    Private Const StopPattern As Integer = &H1FD14

#End Region

#Region "Declares"
    '
    ' Attributes
    '
    ' Minimum number of rows
    Private minRows As Integer
    ' Maximum number of rows
    Private maxRows As Integer
    ' Number of rows of the current symbol
    Private rowCount As Integer
    ' Number of data columns
    Private columnCount As Integer
    ' Security level of the Symbol (ECC)
    Private errorLevel As Integer
    ' Compaction type currently used
    Private currentMode As CompactionType

    '   Indicates that PDF417 code is being produced.
    Private isPdf417 As Boolean
    ' Indicates that MicroPDF417 is enabled. Not yet implemented.
    Private isMicroPdf417 As Boolean
    ' X coordinate of the symbol being drawn
    Private xPos As Integer
    ' Y coordinate of the symbol being drawn
    Private yPos As Integer
    ' Width of a single module
    Private moduleWidthPx As Integer
    ' Height of a row
    Private rowHeightPx As Integer
    ' Input string to be coded
    Private inputText As String
    ' Input bytes to be coded
    Private inputBytes As Byte()
    '
    ' Local variables
    '
    Private statusText As String
    ' Left edge of the symbol
    Private originLeft As Integer
    ' Top edge of the symbol
    Private originTop As Integer
    Private isPrepared As Boolean
    ' Start position of each segment in the input
    Private segmentStarts(5000) As Integer
    ''' <summary>
    ''' -1 gives a plain symbol with no control block; 0 and up name the segment whose start is read
    ''' from segmentStarts and whose successor's start is written back by the encoders.
    ''' </summary>
    Private currentSegment As Integer
    ''' <summary>
    ''' Copied element by element into the control block right after the segment index whenever
    ''' SegmentIndex is 0 or more.
    ''' </summary>
    Private fileIdCodewords() As Integer
    Private fileNameText As String
    Private timeStampText As String
    Private senderText As String
    Private addresseeText As String
    Private fileSizeValue As Integer
    ''' <summary>
    ''' Encoded as the segment count field when 0 or more; CountSegments sets it to 0 for its trial
    ''' runs and to the counted number at the end.
    ''' </summary>
    Private segmentTotal As Integer
    ''' <summary>
    ''' Makes Render append the terminator codeword 922 to the control block even when SegmentCount
    ''' does not mark this segment as the last.
    ''' </summary>
    Private lastSegment As Boolean
    Private checksum As Long
    ''' <summary>
    ''' Pixels taken off dark elements only, width here and height in heightReduction; DrawModule
    ''' never lets either go below 1 pixel.
    ''' </summary>
    Private widthReduction As Integer
    Private heightReduction As Integer
    ''' <summary>
    ''' Flat array of pairs: an even entry holds an input character, the odd entry after it holds a
    ''' one-character subset tag followed by that character's value within the subset.
    ''' </summary>
    Private textTable() As String
    ''' <summary>
    ''' Number of pairs FindTextEntry searches in textTable.
    ''' </summary>
    Private textTableSize As Integer
    ''' <summary>
    ''' String arrays filled by Initialize and read as numbers. eccCoefficients points at the ecc
    ''' table of the current ErrorCorrectionLevel; the cluster tables map a codeword value to its
    ''' bar pattern, one table for each value of row Mod 3.
    ''' </summary>
    Private eccCoefficients As Object, ecc0 As Object, ecc1 As Object, ecc2 As Object, ecc3 As Object, ecc4 As Object, ecc5 As Object, ecc6 As Object, ecc7 As Object, ecc8 As Object, cluster0Patterns As Object, cluster1Patterns As Object, cluster2Patterns As Object
#End Region

    ''' <summary>
    ''' Resets the segment, file and drawing settings and reloads every lookup table; the
    ''' constructor calls it, so calling it again drops earlier Text and segment settings. FileId
    ''' and FileName are not reset here.
    ''' </summary>
    Public Sub Initialize()
        currentSegment = -1
        senderText = StringTable.GetString(53745)
        addresseeText = StringTable.GetString(53745)
        fileSizeValue = 0
        segmentTotal = 0
        lastSegment = False
        checksum = 0
        heightReduction = 0
        widthReduction = 0
        isPdf417 = True
        isMicroPdf417 = False

        ' Each table is one long string split by a separator string; the ecc and cluster tables
        ' all share the same separator.
        textTable = Split(StringTable.GetString(1), StringTable.GetString(1097))
        textTableSize = 97
        ecc0 = Split(StringTable.GetString(1100), StringTable.GetString(1113))
        ecc1 = Split(StringTable.GetString(1116), StringTable.GetString(1113))
        ecc2 = Split(StringTable.GetString(1147), StringTable.GetString(1113))
        ecc3 = Split(StringTable.GetString(1210), StringTable.GetString(1113))
        ecc4 = Split(StringTable.GetString(1333), StringTable.GetString(1113))
        ecc5 = Split(StringTable.GetString(1587), StringTable.GetString(1113))
        ecc6 = Split(StringTable.GetString(2081), StringTable.GetString(1113))
        ecc7 = Split(StringTable.GetString(3077), StringTable.GetString(1113))
        ' The larger tables are stored as several string table entries that are joined before
        ' splitting.
        ecc8 = Split(StringTable.GetString(5051) & StringTable.GetString(6539) & StringTable.GetString(8039), StringTable.GetString(1113))
        cluster0Patterns = Split(StringTable.GetString(9033) & StringTable.GetString(10763) & StringTable.GetString(12493) & StringTable.GetString(14223) & StringTable.GetString(15953) & StringTable.GetString(17683) & StringTable.GetString(19413) & StringTable.GetString(21143) & StringTable.GetString(22873), StringTable.GetString(1113))
        cluster1Patterns = Split(StringTable.GetString(23913) & StringTable.GetString(25643) & StringTable.GetString(27629) & StringTable.GetString(29615) & StringTable.GetString(31601) & StringTable.GetString(33587) & StringTable.GetString(35573) & StringTable.GetString(37559), StringTable.GetString(1113))
        cluster2Patterns = Split(StringTable.GetString(38791) & StringTable.GetString(40777) & StringTable.GetString(42763) & StringTable.GetString(44749) & StringTable.GetString(46735) & StringTable.GetString(48721) & StringTable.GetString(50707) & StringTable.GetString(52693), StringTable.GetString(1113))
        isPrepared = False
        isPdf417 = True
        moduleWidthPx = 1
        rowHeightPx = 7
        xPos = 0
        yPos = 0
        originLeft = 10
        originTop = 10
        columnCount = 10
        minRows = 0
        ' Must come after the ecc tables are loaded, because the setter copies the chosen table
        ' into eccCoefficients.
        ErrorCorrectionLevel = 0

        currentMode = CompactionType.ByteCompaction
        ' Randomize rnd generator
        Randomize()
        inputText = StringTable.GetString(53669)
        ' This later assignment wins, so a new instance encodes the default text in numeric
        ' compaction.
        currentMode = CompactionType.NumericCompaction
    End Sub

    Public Sub New()
        Initialize()
    End Sub

    ' Minimum number of rows
    Public Property MinimumRows() As Integer
        Get
            Return minRows
        End Get
        Set(value As Integer)
            minRows = value
        End Set
    End Property

    ' Maximum number of rows
    Public Property MaximumRows() As Integer
        Get
            Return maxRows
        End Get
        Set(value As Integer)
            ' Encoders cap this field at 90, and 0 means as many rows as fit in 90 and 928 codewords.
            maxRows = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the recorded segment start offsets, so the next segmented run starts reading the
    ''' input from position 0.
    ''' </summary>
    Public Sub ClearSegmentStarts()
        Dim index As Integer
        For index = 0 To UBound(segmentStarts) - 1
            segmentStarts(index) = 0
        Next
    End Sub

    ''' <summary>
    ''' Counts the segments the input needs by encoding each one without drawing. Each Render call
    ''' with a Nothing target writes segmentStarts(index + 1), and the loop stops once that start
    ''' reaches the input length or after 999 segments. Leaves SegmentIndex at the last segment
    ''' encoded and SegmentCount at the count. If a segment cannot be encoded, the exception from
    ''' Render propagates out of this method.
    ''' </summary>
    Public Sub CountSegments()
        Dim index As Integer, length As Integer = 0
        ' Text takes precedence over Data, as in Render, so the length compared must come from the
        ' same source.
        If Len(inputText) = 0 Then
            length = UBound(inputBytes) - LBound(inputBytes) + 1
        Else
            length = Len(inputText)
        End If
        ' segmentStarts(0) is expected to be 0, for example after ClearSegmentStarts; each pass
        ' reads the start its previous pass wrote.
        While segmentStarts(index) < length And index < 999
            ' Reset before each trial render so the control block always carries a count of 0
            ' while the real count is still unknown.
            segmentTotal = 0
            currentSegment = index
            Render(Nothing, True)
            index = index + 1
        End While
        segmentTotal = index

    End Sub

    Public Property BarWidthReduction() As Integer
        Get
            Return widthReduction
        End Get
        Set(ByVal value As Integer)
            widthReduction = value
        End Set
    End Property

    Public Property BarHeightReduction() As Integer
        Get
            Return heightReduction
        End Get
        Set(ByVal value As Integer)
            heightReduction = value
        End Set
    End Property
    'current segment
    Public Property SegmentIndex() As Integer
        Get
            ' Values of 0 and up make Render add a control block and make the encoders resume at
            ' segmentStarts of this index.
            Return currentSegment
        End Get
        Set(ByVal value As Integer)
            currentSegment = value
        End Set
    End Property

    ''' <summary>
    ''' Render copies every element into the control block when SegmentIndex is 0 or more.
    ''' </summary>
    Public Property FileId() As Integer()
        Get
            Return Me.fileIdCodewords
        End Get
        Set(ByVal value As Integer())
            Me.fileIdCodewords = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return Me.fileNameText
        End Get
        Set(ByVal value As String)
            Me.fileNameText = value
        End Set
    End Property

    Public Property TimeStamp() As String
        Get
            Return Me.timeStampText
        End Get
        Set(ByVal value As String)
            Me.timeStampText = value
        End Set
    End Property

    Public Property Sender() As String
        Get
            Return Me.senderText
        End Get
        Set(ByVal value As String)
            Me.senderText = value
        End Set
    End Property

    Public Property Addressee() As String
        Get
            Return Me.addresseeText
        End Get
        Set(ByVal value As String)
            Me.addresseeText = value
        End Set
    End Property

    ''' <summary>
    ''' Encoded only when positive, and only into segment 0.
    ''' </summary>
    Public Property FileSize() As Integer
        Get
            Return Me.fileSizeValue
        End Get
        Set(ByVal value As Integer)
            Me.fileSizeValue = value
        End Set
    End Property

    ''' <summary>
    ''' Below 0 the count field is left out; otherwise it is encoded, and a count equal to
    ''' SegmentIndex + 1 marks the last segment.
    ''' </summary>
    Public Property SegmentCount() As Integer
        Get
            Return Me.segmentTotal
        End Get
        Set(ByVal value As Integer)
            Me.segmentTotal = value
        End Set
    End Property

    Public Property IsLastSegment() As Boolean
        Get
            Return Me.lastSegment
        End Get
        Set(ByVal value As Boolean)
            Me.lastSegment = value
        End Set
    End Property

    ' Current X coordinate of the drawing
    Public ReadOnly Property CurrentX() As Integer
        Get
            Return xPos
        End Get
    End Property

    ' Current Y coordinate of the drawing
    Public ReadOnly Property CurrentY() As Integer
        Get
            ' After Render this is the bottom of the last row: OriginY plus rows times RowHeight,
            ' for example 10 + 3 * 7 = 31.
            Return yPos
        End Get
    End Property

    ' Y coordinate of the top edge of the symbol
    Public Property OriginY() As Integer
        Get
            Return originTop
        End Get
        Set(Value As Integer)
            originTop = Value
        End Set
    End Property

    ' X coordinate of the left edge of the symbol
    Public Property OriginX() As Integer
        Get
            Return originLeft
        End Get
        Set(Value As Integer)
            originLeft = Value
        End Set
    End Property

    ' Number of data columns
    Public Property Columns() As Integer
        Get
            ' The encoders size the symbol with 1 when this is outside 1 to 30; Render draws
            ' Columns codewords per row.
            Return columnCount
        End Get
        Set(Value As Integer)
            columnCount = Value
        End Set
    End Property

    ' Input string to code
    Public Property Text() As String
        Get
            Return inputText
        End Get
        Set(Value As String)
            ' A non-empty Text is encoded instead of Data, each character becoming one byte
            ' through Asc.
            inputText = Value
        End Set
    End Property

    ' Compaction mode, Numeric, Text or Byte mode are supported right now
    Public Property Mode() As CompactionType
        Get
            Return currentMode
        End Get
        Set(Value As CompactionType)
            currentMode = Value
        End Set
    End Property

    ' Thickness of each module in pixels
    Public Property ModuleWidth() As Integer
        Get
            Return moduleWidthPx
        End Get
        Set(Value As Integer)
            ' DrawModule draws one vertical line per pixel, so a value of 2 doubles the width of
            ' every bar and space.
            moduleWidthPx = Value
        End Set
    End Property

    ' Height of each row in pixels
    Public Property RowHeight() As Integer
        Get
            Return rowHeightPx
        End Get
        Set(Value As Integer)
            ' Render replaces 0 with 6 before drawing.
            rowHeightPx = Value

        End Set
    End Property

    ' Error correction level
    Public Property ErrorCorrectionLevel() As Integer
        Get
            Return errorLevel
        End Get
        Set(Value As Integer)
            ' Levels 0 to 8 select the matching coefficient table; other values store the level
            ' but leave eccCoefficients as it was. Every encoder appends 2 ^ (level + 1) check
            ' codewords, for example 8 at level 2.
            errorLevel = Value
            If errorLevel = 0 Then eccCoefficients = ecc0
            If errorLevel = 1 Then eccCoefficients = ecc1
            If errorLevel = 2 Then eccCoefficients = ecc2
            If errorLevel = 3 Then eccCoefficients = ecc3
            If errorLevel = 4 Then eccCoefficients = ecc4
            If errorLevel = 5 Then eccCoefficients = ecc5
            If errorLevel = 6 Then eccCoefficients = ecc6
            If errorLevel = 7 Then eccCoefficients = ecc7
            If errorLevel = 8 Then eccCoefficients = ecc8
        End Set
    End Property

#Region "Methods"

    ' Internal Methods
    Public Function ToBase900(digits As String) As Object
        ' Converts a decimal digit string to base 900 codewords, most significant first. The
        ' string is cut from the right into up to four 11-digit parts held in Doubles; each loop
        ' pass divides the whole number by 900, carrying each part's remainder into the next lower
        ' part as remainder times 10^11, and the remainder left in the lowest part is the next
        ' base 900 digit.
        Dim part1 As Double = 0, part2 As Double = 0, part3 As Double = 0, part4 As Double = 0
        ' The prefix is converted as part of the number, the same way NumericCompact prefixes each
        ' group.
        digits = StringTable.GetString(53718) & digits
        ' For a 25-character string part1 stays 0, part2 gets characters 1 to 3, part3 characters
        ' 4 to 14 and part4 the last 11.
        If Len(digits) > 33 Then
            part1 = Mid(digits, 1, Len(digits) - 33)
        End If
        If Len(digits) > 22 Then
            part2 = Right(Mid(digits, 1, Len(digits) - 22), 11)
        End If
        If Len(digits) > 11 Then
            part3 = Right(Mid(digits, 1, Len(digits) - 11), 11)
        End If
        If Len(digits) > 0 Then
            part4 = Right(digits, 11)
        End If
        Dim remainder1 As Double, remainder2 As Double, remainder3 As Double, remainder4 As Double
        Dim count As Integer
        Dim reversed(30) As Integer
        count = 0
        ' The loop ends when every part is zero, so the number of passes is the number of base 900
        ' digits.
        While (part1 <> 0 Or part2 <> 0 Or part3 <> 0 Or part4 <> 0)
            ' Worked example with only part4 = 1000: remainder4 = 1000 - 1 * 900 = 100 and part4
            ' becomes 1; the next pass emits 1, so the result is 1, 100, and 1 * 900 + 100 = 1000.
            remainder1 = part1 - Fix(part1 / 900) * 900
            part1 = Fix(part1 / 900)
            part2 = part2 + remainder1 * 100000000000
            remainder2 = part2 - Fix(part2 / 900) * 900
            part2 = Fix(part2 / 900)
            part3 = part3 + remainder2 * 100000000000
            remainder3 = part3 - Fix(part3 / 900) * 900
            part3 = Fix(part3 / 900)
            part4 = part4 + remainder3 * 100000000000
            remainder4 = part4 - Fix(part4 / 900) * 900
            part4 = Fix(part4 / 900)

            ' Carrying can push a part past 11 digits; its extra leading digits move into the next
            ' higher part so every part stays an 11-digit slice.
            If Len(CStr(part4)) > 11 Then
                part3 = part3 + Left(CStr(part4), Len(CStr(part4)) - 11)
                part4 = Right(CStr(part4), 11)
            End If
            If Len(CStr(part3)) > 11 Then
                part2 = part2 + Left(CStr(part3), Len(CStr(part3)) - 11)
                part3 = Right(CStr(part3), 11)
            End If
            If Len(CStr(part2)) > 11 Then
                part1 = part1 + Left(CStr(part2), Len(CStr(part2)) - 11)
                part2 = Right(CStr(part2), 11)
            End If
            ' Digits come out least significant first and are reversed into result below.
            reversed(count) = remainder4
            count = count + 1
        End While

        Dim index As Integer
        Dim result(0 To count - 1) As Integer
        For index = 1 To count
            result(index - 1) = reversed(count - index)
        Next
        ToBase900 = result
    End Function

    ''' <summary>
    ''' Text compacts a string for the control block fields. Each character becomes its subset
    ''' value, preceded by 27, 28 or 29 when its subset differs from the current one, and each pair
    ''' of values becomes one codeword of first * 30 + second. Characters missing from the table
    ''' produce nothing.
    ''' </summary>
    Public Function TextCompact(content As String) As Object
        Dim values(1000) As String
        Dim position As Integer = 0
        Dim count As Integer = 0
        Dim handled As Boolean = False
        Dim subset As String = StringTable.GetString(53721)
        Dim entry As String = StringTable.GetString(53721)
        Dim entryIndex As Integer = 0
        Dim value As Integer = 0
        Dim lastLatch As String = StringTable.GetString(53721)
        While position < Len(content)
            entryIndex = FindTextEntry(textTable, textTableSize, Mid(content, position + 1, 1))
            position = position + 1
            If entryIndex >= 0 Then
                ' When the last latch went to the 53724 subset and the current subset is back at
                ' the 53721 subset, the current subset is taken as 53724 before this character is
                ' matched.
                If lastLatch = StringTable.GetString(53724) And subset = StringTable.GetString(53721) Then
                    subset = StringTable.GetString(53724)
                End If
                entry = textTable(entryIndex * 2 + 1)
                value = Mid(entry, 2, Len(entry))
                entry = Mid(entry, 1, 1)
                handled = False
                If entry = subset Then
                    values(count) = value
                    count = count + 1
                    handled = True
                End If
                ' The 53727 subset is reached with 29 for this character only; subset stays
                ' unchanged, so the next character is compared against the earlier subset.
                If entry = StringTable.GetString(53727) And (handled = False) Then
                    values(count) = 29
                    count = count + 1
                    values(count) = value
                    count = count + 1
                    handled = True
                End If
                ' A character of the 53730 subset emits 28 and the encoder stays in that subset
                ' for the following characters.
                If entry = StringTable.GetString(53730) And subset <> StringTable.GetString(53730) And (handled = False) Then
                    values(count) = 28
                    count = count + 1
                    values(count) = value
                    count = count + 1
                    handled = True
                    subset = StringTable.GetString(53730)
                End If
                ' A character of the 53724 subset emits 27, stays in that subset and is recorded
                ' in lastLatch for the check at the top of the loop.
                If entry = StringTable.GetString(53724) And subset <> StringTable.GetString(53724) And (handled = False) Then
                    values(count) = 27
                    count = count + 1
                    values(count) = value
                    count = count + 1
                    handled = True
                    subset = StringTable.GetString(53724)
                    lastLatch = StringTable.GetString(53724)
                End If
                ' Returning to subset StringTable.GetString(53721) emits 27 when coming from StringTable.GetString(53724) and 28
                ' when coming from StringTable.GetString(53730).
                If entry = StringTable.GetString(53721) And (subset <> StringTable.GetString(53721)) And (handled = False) Then
                    If subset = StringTable.GetString(53724) Then
                        values(count) = 27
                        count = count + 1
                    End If
                    ' lastLatch is reset only when leaving the 53730 subset, not when leaving the
                    ' 53724 subset.
                    If subset = StringTable.GetString(53730) Then
                        values(count) = 28
                        count = count + 1
                        lastLatch = StringTable.GetString(53721)
                    End If
                    values(count) = value
                    count = count + 1
                    handled = True
                    subset = StringTable.GetString(53721)
                End If
            End If
        End While
        ' An odd count gets a 29 appended so every codeword is built from two values.
        If count Mod 2 <> 0 Then
            values(count) = 29
            count = count + 1
        End If
        ' count is even here, so count / 2 is exact: 6 values give result(0 To 2).
        Dim result(count / 2 - 1) As Integer
        Dim index As Integer
        For index = 0 To count - 1
            If index Mod 2 = 0 Then
                result(index / 2) = values(index)
            Else
                ' Example: values 1 and 2 at index 0 and 1 become the codeword 1 * 30 + 2 = 32 in
                ' result(0).
                result(Int(index / 2)) = result((index - 1) / 2) * 30 + values(index)
            End If
        Next
        TextCompact = result
    End Function

    ' Encodes the current segment and draws its rows on the target
    Public Sub Render(target As GraphicsWrapper, reset As Boolean)
        ' Encodes the current segment and draws the symbol row by row. With a Nothing target it
        ' only encodes, which still sets rowCount and writes the next start into segmentStarts;
        ' with reset True the target is cleared first.
        Dim segmentIndexCodewords() As Integer, fileNameCodewords() As Integer, senderCodewords() As Integer, _
            addresseeCodewords() As Integer, segmentCountCodewords() As Integer, fileSizeCodewords() As Integer, _
            timeStampCodewords() As Integer
        Dim controlBlock(0) As Integer
        ' Errors below do not reach the caller, except a failed encoding; a failing statement is
        ' skipped and execution continues with the next.
        On Error Resume Next
        ' Clearing happens before the origin is reset, so a target holding an earlier symbol is
        ' wiped only when reset is True.
        If reset And Not target Is Nothing Then target.Clear()

        statusText = ""
        ' Each call starts at the origin; every row moves xPos back to OriginX and yPos down by
        ' rowHeightPx.
        xPos = originLeft
        yPos = originTop
        ' Default values if not set
        If rowHeightPx = 0 Then rowHeightPx = 6

        Dim counter As Integer
        Dim encoded() As Integer
        Dim bytes() As Byte
        Dim codewordIndex As Integer, row As Integer, lastColumn As Integer, cluster As Integer, _
            rowGroup As Integer, rowIndicator As Integer, levelIndicator As Integer
        Dim rowPatterns As Object

        If SegmentIndex > -1 Then
            Dim indexText As String = CStr(SegmentIndex)
            ' Prefixes StringTable.GetString(53733) until the text is five characters long, so index 7 gets four
            ' prefixes.
            For counter = Len(indexText) To 4
                indexText = StringTable.GetString(53733) & indexText
            Next
            segmentIndexCodewords = ToBase900(indexText)
        End If
        ' The segment count gets the same five-character padding as the segment index before
        ' conversion.
        If SegmentCount > -1 Then
            Dim countText As String = CStr(SegmentCount)
            For counter = Len(countText) To 4
                countText = StringTable.GetString(53733) & countText
            Next
            segmentCountCodewords = ToBase900(countText)
        End If
        ' File size and time stamp go through ToBase900, which reads them as decimal numbers.
        If FileSize > 0 Then
            Dim sizeText As String = CStr(FileSize)
            fileSizeCodewords = ToBase900(sizeText)
        End If

        ' TimeStamp is expected to hold only digits, since ToBase900 reads it as a number.
        If Len(TimeStamp) > 0 Then
            timeStampCodewords = ToBase900(TimeStamp)
        End If
        ' File name, sender and addressee are text compacted; characters absent from the text
        ' table are dropped.
        If Len(FileName) > 0 Then
            fileNameCodewords = TextCompact(FileName)
        End If
        If Len(Sender) > 0 Then
            senderCodewords = TextCompact(Sender)
        End If
        If Len(Addressee) > 0 Then
            addresseeCodewords = TextCompact(Addressee)
        End If

        ' Layout: 928, the segment index codewords, the FileId codewords, then optional fields
        ' each opened by 923 and a field number (0 file name, 1 segment count, 2 time stamp, 3
        ' sender, 4 addressee, 5 file size), ending with 922 on the last segment. Fields 2 to 5
        ' are written only in segment 0.
        If SegmentIndex > -1 Then
            ' Macro PDF417 control block
            Dim buffer(500) As Integer
            Dim position As Integer = 0
            buffer(position) = 928
            position = position + 1
            For counter = 0 To UBound(segmentIndexCodewords)
                buffer(position) = segmentIndexCodewords(counter)
                position = position + 1
            Next
            For counter = 0 To UBound(FileId)
                buffer(position) = FileId(counter)
                position = position + 1
            Next

            If Len(FileName) > 0 Then
                buffer(position) = 923
                position = position + 1
                buffer(position) = 0
                position = position + 1
                For counter = 0 To UBound(fileNameCodewords)
                    buffer(position) = fileNameCodewords(counter)
                    position = position + 1
                Next
            End If
            If SegmentCount > -1 Then
                buffer(position) = 923
                position = position + 1
                buffer(position) = 1
                position = position + 1
                For counter = 0 To UBound(segmentCountCodewords)
                    buffer(position) = segmentCountCodewords(counter)
                    position = position + 1
                Next
            End If
            If SegmentIndex = 0 Then
                If Len(TimeStamp) > 0 Then
                    buffer(position) = 923
                    position = position + 1
                    buffer(position) = 2
                    position = position + 1
                    For counter = 0 To UBound(timeStampCodewords)
                        buffer(position) = timeStampCodewords(counter)
                        position = position + 1
                    Next
                End If
                If Len(Sender) > 0 Then
                    buffer(position) = 923
                    position = position + 1
                    buffer(position) = 3
                    position = position + 1
                    For counter = 0 To UBound(senderCodewords)
                        buffer(position) = senderCodewords(counter)
                        position = position + 1
                    Next
                End If
                If Len(Addressee) > 0 Then
                    buffer(position) = 923
                    position = position + 1
                    buffer(position) = 4
                    position = position + 1
                    For counter = 0 To UBound(addresseeCodewords)
                        buffer(position) = addresseeCodewords(counter)
                        position = position + 1
                    Next
                End If
                If FileSize > 0 Then
                    buffer(position) = 923
                    position = position + 1
                    buffer(position) = 5
                    position = position + 1
                    For counter = 0 To UBound(fileSizeCodewords)
                        buffer(position) = fileSizeCodewords(counter)
                        position = position + 1
                    Next
                End If
            End If
            ' The last segment is recognised either from SegmentCount or from IsLastSegment.
            If SegmentCount = SegmentIndex + 1 Or IsLastSegment Then
                buffer(position) = 922
                position = position + 1
            End If
            ' Without a segment index controlBlock stays a one-element array, which the encoders
            ' ignore because they only count a block whose UBound is above 1.
            ReDim controlBlock(position - 1)
            For counter = 0 To position - 1
                controlBlock(counter) = buffer(counter)
            Next
        End If

        If Len(inputText) > 0 Then
            ' ReDim bytes(n) allocates n + 1 elements, so the UBound - LBound passed below equals
            ' the text length, and the Data copy below gets one more element too. A non-empty Text
            ' takes precedence over Data.
            ReDim bytes(Len(inputText))
            Dim byteIndex As Integer
            For byteIndex = 0 To Len(inputText) - 1
                ' Asc gives the character code; NumericCompact and TextCompactSegment turn these
                ' bytes back into characters with Chr.
                bytes(byteIndex) = Asc(Mid(inputText, byteIndex + 1, 1))
            Next
        Else
            ' ReDim Preserve allocates a new array, so Data keeps its size and only the working
            ' copy grows by one element.
            bytes = inputBytes
            ReDim Preserve bytes(UBound(bytes) + 1)
        End If
        ' Every encoder receives the original byte count and the column count, sets rowCount, and
        ' returns the full codeword array or Nothing.
        If currentMode = CompactionType.ByteCompaction Then
            encoded = ByteCompact(bytes, controlBlock, UBound(bytes) - LBound(bytes), columnCount)
        End If

        If currentMode = CompactionType.NumericCompaction Then
            encoded = NumericCompact(bytes, controlBlock, UBound(bytes) - LBound(bytes), Columns)
        End If

        If currentMode = CompactionType.TextCompaction Then
            encoded = TextCompactSegment(bytes, controlBlock, UBound(bytes) - LBound(bytes), Columns)
        End If
        ' Nothing means the data does not fit the symbol or cannot be encoded in this mode.
        If encoded Is Nothing Then
            On Error GoTo 0
            Throw New InvalidOperationException("The data could not be encoded.")
        End If

        ' codewordIndex walks encoded row by row, Columns codewords per row, so encoded needs
        ' rowCount * Columns entries.
        codewordIndex = 0
        For row = 0 To rowCount - 1
            xPos = originLeft
            lastColumn = columnCount - 1
            'Add left and right row indicators
            cluster = row Mod 3
            rowGroup = row \ 3
            rowIndicator = (rowCount - 1) \ 3
            levelIndicator = errorLevel * 3 + (rowCount - 1) Mod 3
            ' Rows cycle through the three pattern tables, so rows 0, 3 and 6 use
            ' cluster0Patterns.
            If cluster = 0 Then
                rowPatterns = cluster0Patterns
            End If
            If cluster = 1 Then
                rowPatterns = cluster1Patterns
            End If
            If cluster = 2 Then
                rowPatterns = cluster2Patterns
            End If
            ' Every pattern is drawn with the same StringTable.GetString(53736) bar string; the widths come from
            ' the pattern's run lengths.
            DrawPattern(target, StringTable.GetString(53736), ToRunLengths(StartPattern), yPos, rowHeightPx)
            If cluster = 0 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + rowIndicator)), yPos, rowHeightPx)
            End If
            If cluster = 1 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + levelIndicator)), yPos, rowHeightPx)
            End If
            If cluster = 2 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + lastColumn)), yPos, rowHeightPx)
            End If
            Dim column As Integer
            ' Each codeword value indexes the row's cluster table, and its pattern is turned into
            ' widths and drawn.
            For column = 0 To Columns - 1
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(encoded(codewordIndex))), yPos, rowHeightPx)
                codewordIndex = codewordIndex + 1
            Next column
            If cluster = 0 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + lastColumn)), yPos, rowHeightPx)
            End If
            If cluster = 1 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + rowIndicator)), yPos, rowHeightPx)
            End If
            If cluster = 2 Then
                DrawPattern(target, StringTable.GetString(53736), ToRunLengths(rowPatterns(30 * rowGroup + levelIndicator)), yPos, rowHeightPx)
            End If

            ' The closing pattern of each row is drawn from fixed bar and width strings in the
            ' string table.
            DrawPattern(target, StringTable.GetString(53753), StringTable.GetString(53772), yPos, rowHeightPx)

            ' Rows follow each other without a gap, so the symbol height is rows times
            ' rowHeightPx.
            yPos = yPos + rowHeightPx
        Next row
    End Sub

    ''' <summary>
    ''' Used only when Text is empty.
    ''' </summary>
    Public Property Data() As Byte()
        Get
            Return inputBytes
        End Get
        Set(Value As Byte())
            inputBytes = Value
        End Set
    End Property

#End Region

#Region "Encoders"

    ''' <summary>
    ''' Computes check codewords modulo 929 over codewords(0) to codewords(length - 1) by polynomial
    ''' division with the coefficients in eccCoefficients, keeping the running remainder in
    ''' remainders. It writes them to codewords(length) onwards, so the array needs room for 2 ^
    ''' (level + 1) more entries; at level 0 that is 2.
    ''' </summary>
    Private Sub AddErrorCorrection(codewords() As Integer, length As Integer)
        ' Error correction level, always compute 2 ^ (level + 1) codewords
        Dim eccCount As Integer = Pow(2, errorLevel + 1)

        ' Definitions
        Dim factor As Integer, product As Integer, complement As Integer, _
        index As Integer, position As Integer
        Dim remainders(eccCount) As Integer

        ' Initialize remainder array to 0
        For index = 0 To eccCount - 1
            remainders(index) = 0
        Next index

        ' Calculate error correction factor
        For position = 0 To length - 1
            ' The feedback term is the incoming codeword plus the highest remainder, reduced
            ' modulo 929.
            factor = (codewords(position) + remainders(eccCount - 1)) Mod 929

            For index = eccCount - 1 To 1 Step -1
                ' Subtraction modulo 929 is done by adding 929 - product; a product of 0 adds 929,
                ' which the Mod folds back to 0.
                product = (factor * eccCoefficients(index)) Mod 929
                complement = 929 - product
                remainders(index) = (remainders(index - 1) + complement) Mod 929
            Next index

            product = (factor * eccCoefficients(0)) Mod 929
            complement = 929 - product
            remainders(0) = complement Mod 929
        Next position

        ' Perform second modulo, too
        For index = eccCount - 1 To 0 Step -1
            ' Negates each remainder modulo 929; a remainder of 0 stays 0.
            If (remainders(index) <> 0) Then remainders(index) = 929 - remainders(index)
        Next index

        ' Append error correction codewords to the input array
        For position = 0 To eccCount - 1
            ' Remainders are written from the highest index down, so remainders(eccCount - 1)
            ' lands at codewords(length).
            codewords(length + position) = remainders(eccCount - (position + 1))
        Next position

    End Sub
    ''' <summary>
    ''' Turns a bit mask into a string of run lengths, highest bits first. It walks bits 0 to 16,
    ''' counts consecutive equal bits and puts each finished count in front of the result. Example:
    ''' bits 16 down to 0 reading 1111 0000 1111 0000 1 give runs 1, 4, 4, 4, 4 from bit 0 up,
    ''' producing the string 44441.
    ''' </summary>
    Private Function ToRunLengths(pattern As Long) As String
        Dim mask As Long = 1, previous As Long = -1, result As String = StringTable.GetString(53745), current As Long, _
        run As Integer
        Dim bitIndex As Integer = 0

        Do
            ' Only the first pass seeds previous from bit 0, so bit 0 starts the first run.
            If (previous = -1) Then
                previous = pattern And mask
                If (previous > 0) Then previous = 1
            End If

            current = pattern And mask

            If (current > 0) Then current = 1

            If (previous = current) Then
                run = run + 1
            Else
                ' run is an Integer joined as text; the last run is added after the loop because
                ' no bit change ends it.
                result = run & result
                previous = pattern And mask
                If (previous > 0) Then previous = 1
                run = 1
            End If

            mask = mask * 2
            bitIndex = bitIndex + 1
        Loop While bitIndex <= 16
        result = run & result
        ToRunLengths = result
    End Function

    ''' <summary>
    ''' Linear search of the character entries; returns the pair index of the first match or -1 when
    ''' the character is not in the table.
    ''' </summary>
    Private Function FindTextEntry(table() As String, count As Integer, character As String) As Object
        Dim index As Integer
        ' Character value
        For index = 0 To count - 1
            If table(index * 2) = character Then
                FindTextEntry = index
                Exit Function
            End If
        Next
        FindTextEntry = -1
    End Function

    ''' <summary>
    ''' Numeric compacts digit bytes from the current segment start: groups of up to 44 characters
    ''' are each prefixed and converted to base 900, until the next group would exceed the data
    ''' capacity. The result holds the length codeword, latch 902, the data, 900 padding, the
    ''' control block and the check codewords; Nothing is returned when the symbol cannot be sized.
    ''' </summary>
    Private Function NumericCompact(source() As Byte, controlBlock() As Integer, length As Integer, columnsPerRow As Integer) As Object
        Dim start As Long
        Dim controlCount As Integer = 0
        ' A control block counts only when it has more than two elements; Render passes a
        ' one-element array when there is none.
        If UBound(controlBlock) > 1 Then controlCount = UBound(controlBlock) + 1

        Dim capacity As Integer, dataCapacity As Integer, fillIndex As Integer
        Dim eccCount As Integer = Pow(2, errorLevel + 1)
        Dim usedCount As Integer = 0

        ' Column counts outside 1 to 30 fall back to 1 for sizing.
        If columnsPerRow < 1 Or columnsPerRow > 30 Then columnsPerRow = 1

        capacity = 928
        dataCapacity = 928

        ' Number of codewords until this point
        If currentSegment > 0 Then
            ' Segment 0 and unsegmented symbols start at the beginning of the input.
            start = segmentStarts(currentSegment)
        End If

        ' Maximum number of rows allowed
        If maxRows > 90 Then maxRows = 90
        ' Rows to be used
        If maxRows > 0 Then
            ' maxRows 0 means as many whole rows as fit in 90 rows and 928 codewords.
            capacity = columnsPerRow * maxRows
        End If
        ' Whole rows only. Example: 10 columns without a row limit give Min(928, Min(90, 92) * 10)
        ' = 900; 11 columns give Min(90, 84) * 11 = 924.
        capacity = Min(capacity, Min(90, 928 \ columnsPerRow) * columnsPerRow)

        ' This is the maximum value possible.
        dataCapacity = capacity - eccCount - controlCount

        ' A negative capacity means the check and control codewords alone do not fit, and the
        ' function returns Nothing.
        If dataCapacity >= 0 Then
            Dim rows As Integer, index As Integer
            ' Sized for at least 929 entries, which covers a full symbol of 928 codewords.
            Dim codewords(Math.Max(length, 928)) As Integer
            Dim group(30) As Integer
            Dim position As Integer = start
            Dim count As Integer
            Dim groupStart As Integer = position
            ' Slots 0 and 1 are kept for the length codeword and the latch, so data starts at 2.
            count = 2

            While position < length

                Dim digits As String = StringTable.GetString(53718)
                groupStart = position

                ' Takes a maximum of 44 digits from the input array
                Dim digitIndex As Integer
                ' Up to 44 input characters make one group; Chr turns each byte back into its
                ' character.
                For digitIndex = 0 To 43
                    If position < length Then
                        digits = digits & Chr(source(position))
                        position = position + 1
                    Else
                        Exit For
                    End If
                Next digitIndex

                ' Convert the digits to base 900 here
                Dim part1 As Double = 0
                Dim part2 As Double = 0
                Dim part3 As Double = 0
                Dim part4 As Double = 0
                ' divide string according to 11 characters
                If Len(digits) > 33 Then part1 = Mid(digits, 1, Len(digits) - 33)
                If Len(digits) > 22 Then part2 = Right(Mid(digits, 1, Len(digits) - 22), 11)
                If Len(digits) > 11 Then part3 = Right(Mid(digits, 1, Len(digits) - 11), 11)
                If Len(digits) > 0 Then part4 = Right(digits, 11)

                Dim remainder1 As Double, remainder2 As Double, remainder3 As Double, remainder4 As Double
                Dim groupCount As Integer = 0
                While part1 <> 0 Or part2 <> 0 Or part3 <> 0 Or part4 <> 0
                    remainder1 = part1 - Fix(part1 / 900) * 900
                    part1 = Fix(part1 / 900)
                    part2 = part2 + remainder1 * 100000000000
                    remainder2 = part2 - Fix(part2 / 900) * 900
                    part2 = Fix(part2 / 900)
                    part3 = part3 + remainder2 * 100000000000
                    remainder3 = part3 - Fix(part3 / 900) * 900
                    part3 = Fix(part3 / 900)
                    part4 = part4 + remainder3 * 100000000000
                    remainder4 = part4 - Fix(part4 / 900) * 900
                    part4 = Fix(part4 / 900)

                    If Len(CStr(part4)) > 11 Then
                        part3 = part3 + Left(CStr(part4), Len(CStr(part4)) - 11)
                        part4 = Right(CStr(part4), 11)
                    End If

                    If Len(CStr(part3)) > 11 Then
                        part2 = part2 + Left(CStr(part3), Len(CStr(part3)) - 11)
                        part3 = Right(CStr(part3), 11)
                    End If

                    If Len(CStr(part2)) > 11 Then
                        part1 = part1 + Left(CStr(part2), Len(CStr(part2)) - 11)
                        part2 = Right(CStr(part2), 11)
                    End If

                    group(groupCount) = remainder4
                    groupCount = groupCount + 1
                End While

                ' Stop if the group does not fit any more
                If count + groupCount > dataCapacity Then
                    ' The whole group is dropped and position moves back to its start, so the next
                    ' segment begins with it.
                    position = groupStart
                    Exit While
                End If

                ' Add values (stored reversely)
                For index = 1 To groupCount
                    codewords(count) = group(groupCount - index)
                    count = count + 1
                    usedCount = usedCount + 1
                Next index
            End While

            ' A plain render (currentSegment -1) leaves entry 0, the start of segment 0, at 0.
            If currentSegment > -1 Then segmentStarts(currentSegment + 1) = position
            ' Adds the two header slots, the check codewords and the control block to the data
            ' codewords to get the symbol size.
            usedCount = usedCount + 2 + eccCount + controlCount

            ' Example: 20 data codewords at level 2 with no control block give 20 + 2 + 8 = 30
            ' codewords, which is 6 rows at 5 columns.
            rows = usedCount \ columnsPerRow

            If usedCount Mod columnsPerRow <> 0 Then rows = rows + 1

            ' Make sure that there is data in the symbol
            If rows < 3 Then rows = 3
            If rows <= 90 Then

                ' MinimumRows is used instead whenever it is at least the computed count.
                If rows > MinimumRows Then
                    rowCount = rows
                Else
                    rows = MinimumRows
                    rowCount = MinimumRows
                End If
                ' Maximum size can be exceeded, increase row size if necessary
                usedCount = rows * columnsPerRow
                ' Nothing is returned when rows times columns exceed 928.
                If usedCount <= 928 Then

                    ' Pads with 900 until the data, control block and check codewords fill every
                    ' slot.
                    While count < usedCount - eccCount - controlCount
                        ' Add filler character
                        codewords(count) = 900
                        count = count + 1
                    End While

                    For fillIndex = 0 To controlCount - 1
                        codewords(count) = controlBlock(fillIndex)
                        count = count + 1
                    Next fillIndex

                    ' Add number of codewords that represent content
                    codewords(0) = count
                    ' Numeric compaction latch
                    codewords(1) = 902
                    ' The length codeword counts itself, the latch, data, padding and control
                    ' block, but not the check codewords appended after them.
                    AddErrorCorrection(codewords, count)

                    ' Copy to output array
                    Dim result(usedCount + 1) As Integer

                    For index = 0 To usedCount - 1
                        result(index) = codewords(index)
                    Next

                    NumericCompact = result
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Byte compacts the input: full groups of six bytes become five base 900 codewords under latch
    ''' 924, and leftover bytes become one codeword each under latch 901. The row count is estimated
    ''' from the input length first; data stops when the symbol is full, and the position reached is
    ''' stored as the next segment start.
    ''' </summary>
    Private Function ByteCompact(source() As Byte, controlBlock() As Integer, length As Integer, columnsPerRow As Integer) As Object
        ' Function to encode a message with Byte Compaction
        Dim controlCount As Integer = 0
        If UBound(controlBlock) > 1 Then controlCount = UBound(controlBlock) + 1

        Dim capacity As Integer, dataCapacity As Integer, fillIndex As Integer
        Dim start As Long
        Dim eccCount As Integer = Pow(2, errorLevel + 1)
        Dim total As Integer = 0

        ' Messages larger than maximum allowed input message size will exceed the given Error Correction Level, 
        ' Transcoder should choose higher error correction level or message should be split into pieces

        start = 0
        If currentSegment > 0 Then
            start = segmentStarts(currentSegment)
        End If

        ' Transcoder inputs must have valid number of rows and columns.
        If columnsPerRow < 1 Or columnsPerRow > 30 Then columnsPerRow = 1

        ' Maximum number of codewords allowed
        capacity = 928

        If maxRows > 90 Then maxRows = 90
        ' Rows to be used
        If maxRows > 0 Then
            capacity = columnsPerRow * maxRows
        End If
        ' Whole rows only, at most 90 of them and 928 codewords.
        capacity = Min(capacity, Min(90, 928 \ columnsPerRow) * columnsPerRow)

        ' Estimate: 2 header codewords, five per six bytes, one per leftover byte, plus check and
        ' control codewords. / is floating-point here, so 20 bytes at level 1 without a control
        ' block give 2 + 16.67 + 2 + 4 = 24.67, stored as 25.
        total = (2 + (length - start) / 6 * 5 + (length - start) Mod 6) + eccCount + controlCount
        ' Capped at capacity, so a large input still gives a full symbol and the rest moves to the
        ' next segment.
        If total > capacity Then total = capacity
        Dim rows As Integer = total \ columnsPerRow

        If total Mod columnsPerRow <> 0 Then rows = rows + 1

        ' Make sure that there is data in the symbol
        If rows < 3 Then rows = 3
        If rows <= 90 Then
            ' minRows raises the row count only when it is larger.
            If rows < minRows Then
                rows = minRows
            End If

            rowCount = rows
            total = rows * columnsPerRow
            dataCapacity = total - eccCount - controlCount
            ' Check if value fits in computed size
            If dataCapacity >= 0 Then
                If total <= 928 Then
                    ' Exactly rows times columns entries, which is what Render draws.
                    Dim codewords(0 To total - 1) As Integer
                    ' Current index inside the input array
                    Dim position As Integer = start
                    Dim count As Integer

                    count = 2
                    ' Add byte mode latch char
                    codewords(1) = 901

                    ' Add always six bytes at once as five codewords
                    While position + 5 < length And dataCapacity >= count + 5
                        ' Six bytes as a base 256 number stay below 2 ^ 48, which a Double holds
                        ' exactly and which always fits in five base 900 digits.
                        Dim value As Double = 0
                        Dim offset As Integer

                        For offset = 0 To 5 ' Loop to get all six bytes
                            value = value * 256
                            Dim current As Integer = source(position)
                            position = position + 1

                            If current < 0 Then
                                current = 256 + current
                            End If

                            value = value + current

                        Next offset

                        ' Digits are written from the right: offset 0 fills count + 4, the least
                        ' significant place.
                        For offset = 0 To 4
                            ' converting the group of six bytes to base 900
                            codewords(count + 4 - offset) = value - Fix(value / 900) * 900
                            value = Fix(value / 900)
                        Next offset

                        count = count + 5
                        ' Once any six-byte group is written, latch 924 replaces the initial 901.
                        codewords(1) = 924
                    End While
                    ' Latch 901 again if bytes remain that do not fill a group of six
                    If position < length And count < dataCapacity Then
                        ' Switching back to 901 happens only when leftover bytes remain and there
                        ' is room for them.
                        codewords(1) = 901
                    End If

                    ' Add remaining raw input bytes
                    While position < length And count < dataCapacity
                        ' Each leftover byte is stored as its value 0 to 255 while room remains.
                        codewords(count) = source(position)
                        position = position + 1
                        If codewords(count) < 0 Then codewords(count) = 256 + codewords(count)
                        count = count + 1
                    End While
                    ' Bytes that did not fit are left for the next segment, which starts at this
                    ' position.
                    If currentSegment > -1 Then segmentStarts(currentSegment + 1) = position

                    ' Fill remaining
                    While count < total - eccCount - controlCount
                        ' Pads with 900 up to the slots reserved for the control block and check
                        ' codewords.
                        codewords(count) = 900
                        count = count + 1
                    End While

                    For fillIndex = 0 To controlCount - 1
                        codewords(count) = controlBlock(fillIndex)
                        count = count + 1
                    Next fillIndex

                    ' Add number of codewords that represent content
                    codewords(0) = count

                    ' Writes the check codewords into the last eccCount slots of the array.
                    AddErrorCorrection(codewords, count)

                    ByteCompact = codewords
                End If
            End If
        End If
    End Function

    ' Encodes the content of a text segment of the byte array.
    Private Function TextCompactSegment(source() As Byte, controlBlock() As Integer, length As Integer, columnsPerRow As Integer) As Object
        ' Text compacts input bytes with the same subset switching as TextCompact, stopping before
        ' the values would overflow the data capacity. Pairs of values become codewords after
        ' result(0), which holds the number of non-check codewords; padding pairs and the control
        ' block fill the rest before the check codewords. Console messages report cases that do
        ' not fit, and Nothing is returned then.
        Dim controlCount As Integer, start As Integer = 0

        ' Check if the control block has more than one item
        controlCount = 0
        If UBound(controlBlock) > 1 Then controlCount = UBound(controlBlock) + 1

        Dim eccCount As Integer = Pow(2, errorLevel + 1)
        Dim total As Integer = 0, rows As Integer
        Dim subset As String = StringTable.GetString(53721), entry As String = StringTable.GetString(53721)
        Dim entryIndex As Integer = 0, value As Integer = 0
        Dim lastLatch As String = StringTable.GetString(53721)

        ' Transcoder inputs must have valid number of rows and columns.
        If columnsPerRow < 1 Or columnsPerRow > 30 Then columnsPerRow = 1

        Dim capacity As Integer = 928
        Dim dataCapacity As Integer = 928

        ' Number of codewords until this point
        If SegmentIndex > 0 Then
            ' Resumes from the stored start only when SegmentIndex is above 0.
            start = segmentStarts(currentSegment)
        End If

        ' Maximum number of rows allowed
        If maxRows > 90 Then maxRows = 90

        ' Rows to be used
        If MaximumRows > 0 Then capacity = columnsPerRow * MaximumRows
        capacity = Min(capacity, Min(90, 928 \ columnsPerRow) * columnsPerRow)

        ' This is the maximum value possible.
        dataCapacity = capacity - eccCount - controlCount

        ' When the check and control codewords alone exceed the capacity, only a console message
        ' is written and Nothing is returned.
        If dataCapacity < 0 Then
            ' Message is too long for length max
            Console.WriteLine(StringTable.GetString(53791))

        Else

            Dim groupStart As Integer, countStart As Integer
            ' Holds subset values before pairing, including the padding values added later.
            Dim values(0 To 1000 + (length * 3)) As Integer
            Dim position As Integer = start, count As Integer = 0, handled As Boolean = False

            groupStart = 0
            countStart = 0

            While position < length

                ' Position and value count before this character, kept so it can be taken back
                ' when it overflows.
                groupStart = position
                countStart = count
                ' Get char index
                entryIndex = FindTextEntry(textTable, textTableSize, Chr(source(position)))
                position = position + 1

                If entryIndex >= 0 Then
                    ' Check if character pattern has started
                    If lastLatch = StringTable.GetString(53724) And subset = StringTable.GetString(53721) Then
                        ' Assume alpha pattern for 1st char
                        subset = StringTable.GetString(53724)
                    End If

                    ' Get pattern
                    entry = textTable(entryIndex * 2 + 1)
                    value = Mid(entry, 2, Len(entry))

                    entry = Mid(entry, 1, 1)

                    handled = False

                    ' If current char's pattern is equal to active pattern
                    ' add value to array directly
                    If entry = subset Then
                        values(count) = value
                        count = count + 1

                        handled = True
                    End If

                    If entry = StringTable.GetString(53727) And (handled = False) Then
                        values(count) = 29
                        count = count + 1

                        values(count) = value
                        count = count + 1

                        handled = True
                    End If

                    If entry = StringTable.GetString(53730) And subset <> StringTable.GetString(53730) And (handled = False) Then
                        values(count) = 28
                        count = count + 1

                        values(count) = value
                        count = count + 1

                        handled = True
                        subset = StringTable.GetString(53730)
                    End If

                    If entry = StringTable.GetString(53724) And subset <> StringTable.GetString(53724) And (handled = False) Then
                        values(count) = 27
                        count = count + 1

                        values(count) = value
                        count = count + 1

                        handled = True
                        subset = StringTable.GetString(53724)
                        lastLatch = StringTable.GetString(53724)
                    End If

                    If entry = StringTable.GetString(53721) And subset <> StringTable.GetString(53721) And (handled = False) Then

                        If subset = StringTable.GetString(53724) Then
                            values(count) = 27
                            count = count + 1
                        End If

                        If subset = StringTable.GetString(53730) Then
                            values(count) = 28
                            count = count + 1
                            lastLatch = StringTable.GetString(53721)
                        End If

                        values(count) = value
                        count = count + 1

                        handled = True
                        subset = StringTable.GetString(53721)
                    End If
                End If

                ' Stop before the content exceeds the capacity
                If (Math.Ceiling(count / 2 + 1) >= dataCapacity) Then
                    ' Example: with dataCapacity 20, 38 values give Ceiling(19 + 1) = 20, so this
                    ' character is taken back and the next segment starts with it.
                    position = groupStart
                    count = countStart
                    Exit While
                End If
            End While

            ' Check if there is a need to add padding
            If count Mod 2 <> 0 Then
                values(count) = 29
                count = count + 1
            End If

            ' The position reached is stored as the start of the next segment.
            If currentSegment > -1 Then segmentStarts(currentSegment + 1) = position

            ' One codeword per two values plus the length codeword, then check and control
            ' codewords. Example: 16 values at level 1 without a control block give 8 + 1 + 4 =
            ' 13, which is 3 rows at 5 columns.
            total = (count \ 2 + 1) + (eccCount + controlCount)

            Dim dataCount As Integer = (count \ 2 + 1)

            rows = total \ columnsPerRow

            If total Mod columnsPerRow <> 0 Then rows = rows + 1

            ' Make sure that there is data in the symbol
            If rows < 3 Then rows = 3

            ' More than 90 rows: the row count is written to the console and Nothing is returned.
            If rows > 90 Then
                ' Application row exceeded
                Console.WriteLine(StringTable.GetString(53854) & rows)
            Else

                If rows > MinimumRows Then
                    rowCount = rows
                Else
                    rows = MinimumRows
                    rowCount = MinimumRows
                End If

                ' Maximum size can be exceeded, increase row size if necessary
                total = rows * columnsPerRow
                If total <= 928 Then

                    Dim index As Integer
                    ' Fill with padding codewords
                    For index = 0 To total - eccCount - dataCount - controlCount - 1
                        values(count) = 30
                        count = count + 1
                        values(count) = 0
                        count = count + 1
                    Next

                    ' result(0) is the length codeword, so paired values start at result(1).
                    Dim result(0 To total) As Integer

                    result(0) = total - eccCount
                    ' Combine pairs of text values into codewords
                    For index = 1 To count
                        ' When index - 1 is even the value opens a codeword; the next value
                        ' completes it as first * 30 + second, so values 0 and 1 form result(1),
                        ' values 2 and 3 form result(2).
                        If (index - 1) Mod 2 = 0 Then
                            result((index - 1) \ 2 + 1) = values(index - 1)
                        Else
                            result(index \ 2) = result((index - 1) \ 2 + 1) * 30 + values(index - 1)
                        End If
                    Next

                    ' The control block fills the slots between the padding and the check
                    ' codewords.
                    For index = 0 To controlCount - 1
                        result(total - eccCount - controlCount + index) = controlBlock(index)
                    Next index

                    ' Check codewords are computed over everything before them, result(0)
                    ' included.
                    AddErrorCorrection(result, total - eccCount)

                    TextCompactSegment = result
                Else
                    ' Application row exceeded
                    Console.WriteLine(StringTable.GetString(53883) & total & StringTable.GetString(53958))
                End If
            End If

        End If
    End Function

#End Region

#Region "Renderer"
    ''' <summary>
    ''' Draws one element per character of bars: dark when it equals StringTable.GetString(54010), with the width
    ''' character giving 1 to 8 modules. A width character that matches no branch draws nothing and
    ''' leaves xPos unchanged.
    ''' </summary>
    Private Sub DrawPattern(target As GraphicsWrapper, bars As String, widths As String, top As Integer, height As Integer)
        ' bars and widths are read in step, one character each, and every element advances xPos,
        ' so the patterns of a row follow one another from left to right.
        Dim index As Integer
        Dim bar As String, width As String
        For index = 0 To Len(bars) - 1
            bar = Mid(bars, index + 1, 1)
            width = Mid(widths, index + 1, 1)

            ' Three different width characters all draw a single module.
            If (width = StringTable.GetString(54007)) Then
                DrawModule(target, moduleWidthPx, bar = StringTable.GetString(54010), top, height)

            ElseIf width = StringTable.GetString(54013) Then
                DrawModule(target, moduleWidthPx, bar = StringTable.GetString(54010), top, height)

            ElseIf width = StringTable.GetString(53718) Then
                DrawModule(target, moduleWidthPx, bar = StringTable.GetString(54010), top, height)
                'If double width
            ElseIf width = StringTable.GetString(54016) Then
                DrawModule(target, moduleWidthPx * 2, bar = StringTable.GetString(54010), top, height)
                ' If triple width
            ElseIf width = StringTable.GetString(54019) Then
                DrawModule(target, moduleWidthPx * 3, bar = StringTable.GetString(54010), top, height)
                ' If fourfold width
            ElseIf width = StringTable.GetString(54022) Then
                DrawModule(target, moduleWidthPx * 4, bar = StringTable.GetString(54010), top, height)
                ' If fivefold width
            ElseIf width = StringTable.GetString(54025) Then
                DrawModule(target, moduleWidthPx * 5, bar = StringTable.GetString(54010), top, height)
                ' If sixfold width
            ElseIf width = StringTable.GetString(54028) Then
                DrawModule(target, moduleWidthPx * 6, bar = StringTable.GetString(54010), top, height)
                ' If sevenfold width
            ElseIf width = StringTable.GetString(54031) Then
                DrawModule(target, moduleWidthPx * 7, bar = StringTable.GetString(54010), top, height)

                ' If eightfold width
            ElseIf width = StringTable.GetString(54034) Then
                DrawModule(target, moduleWidthPx * 8, bar = StringTable.GetString(54010), top, height)
            End If
        Next index
    End Sub

    ''' <summary>
    ''' A dark element is drawn as barWidth vertical lines one pixel apart, from top down barHeight
    ''' pixels; a light element draws nothing and only moves xPos. Reductions apply to dark elements
    ''' only and stop at 1 pixel, and xPos moves by the reduced width, so a width of 3 with
    ''' reduction 1 draws 2 lines and advances 2.
    ''' </summary>
    Private Sub DrawModule(target As GraphicsWrapper, width As Integer, dark As Boolean, top As Integer, height As Integer)

        Dim offset As Integer
        ' Dark bars may be reduced in width and height
        Dim barWidth As Integer = width, barHeight As Integer = height
        If dark And widthReduction > 0 And barWidth > 0 Then
            barWidth = barWidth - widthReduction
            If barWidth <= 0 Then
                barWidth = 1
            End If
        End If
        If dark And heightReduction > 0 And barHeight > 0 Then
            barHeight = barHeight - heightReduction
            If barHeight <= 0 Then
                barHeight = 1
            End If
        End If
        ' Light elements skip drawing entirely; the space they leave is whatever the target
        ' already shows.
        If dark = True Then

            Dim linePen As New Pen(Color.Black, 1)

            For offset = 0 To barWidth - 1
                Dim startPoint As New PointF(xPos + offset, top)
                Dim endPoint As PointF = New PointF(xPos + offset, top + barHeight)

                ' With a Nothing target nothing is drawn, but xPos still advances, so CurrentX
                ' ends the same as when drawing.
                If target IsNot Nothing Then target.DrawLine(linePen, startPoint, endPoint)
            Next offset
        End If


        ' Update current X coordinate
        xPos = xPos + barWidth
    End Sub
#End Region
End Class
End Namespace
