' Decodes a string of pattern letters, read from a scanned barcode, into text for the symbologies
' listed in BarcodeType. The constructor picks one symbology and fills hash, a case-insensitive
' table that maps each symbol's pattern string to its BarcodeSymbols entry. It also sets the
' start, stop and center patterns and the chunk sizes the decoders read. Decode then hands the
' whole stream to one scanner chosen by CodeType: DecodeNarrow for Code 39, Interleaved 2 of 5 and
' Code 11, or the separate scanners for Code 93, Codabar, Code 128 and the EAN/UPC family. Each
' scanner checks the start pattern, cuts fixed-length chunks, looks each one up in hash and stops
' at the stop pattern; an unknown chunk or a missing stop gives an empty string.
Partial Friend Class DefBarcode
    Inherits BarcodeDef
    '****************************************************************
    ' Purpose: Generate per symbol barcode stream of bar/space data for each supported barcode symbol.
    '   This code contains bar/space stream data for:
    '       2 of 5 interleaved
    '       Code39
    '       Code11
    '       Code93
    '       Codabar
    '       Code128
    '       EAN8, EAN13, UPCA
    '
    ' Date Created   2/5/13
    '****************************************************************

    Private StartSymbolA As BarcodeSymbols
    ''' <summary>
    ''' StartSymbolB to StartSymbolD hold alternative start patterns. DecodeCodabar tries all four
    ''' starts and Decode128 tries A to C. The other builders give B to D empty encodings, and their
    ''' decoders never read them.
    ''' </summary>
    Private StartSymbolB As BarcodeSymbols
    Private StartSymbolC As BarcodeSymbols
    Private StartSymbolD As BarcodeSymbols
    ''' <summary>
    ''' Stop patterns mirror the start fields. DecodeCodabar compares its four stops directly as
    ''' strings. The other decoders find the stop by a hash lookup, which is why every builder
    ''' except Codabar's registers StopSymbolA there, and Code 128 also registers StopSymbolB.
    ''' </summary>
    Private StopSymbolA As BarcodeSymbols
    Private StopSymbolB As BarcodeSymbols
    Private StopSymbolC As BarcodeSymbols
    Private StopSymbolD As BarcodeSymbols
    ''' <summary>
    ''' DecodeEAN uses CenterSymbol to recognise the guard between the left and right digit halves,
    ''' taking it whenever a digit chunk is not found in hash.
    ''' </summary>
    Private CenterSymbol As BarcodeSymbols
    ''' <summary>
    ''' Maps a pattern string (a symbol's Encoding) to its BarcodeSymbols entry. The constructor
    ''' builds it for the chosen symbology and every decoder reads it. Keys compare
    ''' case-insensitively, so upper- and lower-case pattern letters find the same entry.
    ''' </summary>
    Private hash As System.Collections.Hashtable
    ''' <summary>
    ''' Selects the decoder in Decode. The constructor sets it through BarType. Changing BarType
    ''' later switches the decoder but leaves hash and the start/stop fields as the constructor
    ''' built them.
    ''' </summary>
    Private CodeType As BarcodeType

    ''' <summary>
    ''' Each member selects a table builder in New and a decoder in Decode. UPCA has no table of its
    ''' own and reuses the EAN-13 one.
    ''' </summary>
    Friend Enum BarcodeType
        EAN13
        UPCA
        ILV2OF5
        Code39
        Code11
        Code93
        EAN8
        Codabar
        Code128
    End Enum


    ''' <summary>
    ''' Minimum input length that DecodeNarrow, Decode93, DecodeCodabar and Decode128 check before
    ''' reading the start pattern. DecodeEAN ignores it and demands an exact length instead.
    ''' </summary>
    Friend Overrides ReadOnly Property MinBarCount() As Integer
        Get
            Return 23
        End Get
    End Property

    ''' <summary>
    ''' Only stores CodeType. It does not rebuild the symbol table, so the table always belongs to
    ''' the type passed to New.
    ''' </summary>
    Friend Property BarType() As BarcodeType
        Set(ByVal Value As BarcodeType)
            CodeType = Value
        End Set
        Get
            Return CodeType
        End Get
    End Property

    ''' <summary>
    ''' Builds the Code 11 table: eleven six-letter data patterns for the digits and the dash, a
    ''' six-letter start that is compared rather than stored, and a five-letter stop stored in hash.
    ''' SymbolLength 6 is the chunk size DecodeNarrow reads while more than six letters remain.
    ''' </summary>
    Private Sub CreateCode11SymbolTable()
        Dim symbolList(10) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "", "NNNNWN")
        symbolList(1) = New BarcodeSymbols(1, "1", "", "WNNNWN")
        symbolList(2) = New BarcodeSymbols(2, "2", "", "NWNNWN")
        symbolList(3) = New BarcodeSymbols(3, "3", "", "WWNNNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "", "NNWNWN")
        symbolList(5) = New BarcodeSymbols(5, "5", "", "WNWNNN")
        symbolList(6) = New BarcodeSymbols(6, "6", "", "NWWNNN")
        symbolList(7) = New BarcodeSymbols(7, "7", "", "NNNWWN")
        symbolList(8) = New BarcodeSymbols(8, "8", "", "WNNWNN")
        symbolList(9) = New BarcodeSymbols(9, "9", "", "WNNNNN")
        symbolList(10) = New BarcodeSymbols(10, "-", "", "NNWNNN")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 10
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, "", symbolList(idx).Encoding)
            ' Hashtable.Add throws ArgumentException on a repeated key, so every pattern in the
            ' list must be distinct. The copy keeps Value, Text and Encoding and takes an empty
            ' parity.
            hash.Add(entry.Encoding, entry)
        Next

        ' The start is matched by string compare and then skipped.
        StartSymbolA = New BarcodeSymbols(-1, "S", "", "NNWWNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")
        StopSymbolA = New BarcodeSymbols(-1, "E", "", "NNWWN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        ' The indexer adds the key, or replaces an existing one, instead of throwing. DecodeNarrow
        ' can find the stop only through this lookup. All data keys have six letters, so the
        ' five-letter stop is the only key of its length.
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 6
    End Sub

    ''' <summary>
    ''' Builds the Code 39 table: 44 ten-letter patterns for digits, letters, punctuation, space and
    ''' the star; a start equal to the star pattern; and a nine-letter stop registered in hash.
    ''' DecodeNarrow reads ten-letter chunks while more than ten letters remain, then looks up the
    ''' next nine.
    ''' </summary>
    Private Sub CreateCode39SymbolTable()
        Dim symbolList(43) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "", "NNNWWNWNNN")
        symbolList(1) = New BarcodeSymbols(1, "1", "", "WNNWNNNNWN")
        symbolList(2) = New BarcodeSymbols(2, "2", "", "NNWWNNNNWN")
        symbolList(3) = New BarcodeSymbols(3, "3", "", "WNWWNNNNNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "", "NNNWWNNNWN")
        symbolList(5) = New BarcodeSymbols(5, "5", "", "WNNWWNNNNN")
        symbolList(6) = New BarcodeSymbols(6, "6", "", "NNWWWNNNNN")
        symbolList(7) = New BarcodeSymbols(7, "7", "", "NNNWNNWNWN")
        symbolList(8) = New BarcodeSymbols(8, "8", "", "WNNWNNWNNN")
        symbolList(9) = New BarcodeSymbols(9, "9", "", "NNWWNNWNNN")
        symbolList(10) = New BarcodeSymbols(10, "A", "", "WNNNNWNNWN")
        symbolList(11) = New BarcodeSymbols(11, "B", "", "NNWNNWNNWN")
        symbolList(12) = New BarcodeSymbols(12, "C", "", "WNWNNWNNNN")
        symbolList(13) = New BarcodeSymbols(13, "D", "", "NNNNWWNNWN")
        symbolList(14) = New BarcodeSymbols(14, "E", "", "WNNNWWNNNN")
        symbolList(15) = New BarcodeSymbols(15, "F", "", "NNWNWWNNNN")
        symbolList(16) = New BarcodeSymbols(16, "G", "", "NNNNNWWNWN")
        symbolList(17) = New BarcodeSymbols(17, "H", "", "WNNNNWWNNN")
        symbolList(18) = New BarcodeSymbols(18, "I", "", "NNWNNWWNNN")
        symbolList(19) = New BarcodeSymbols(19, "J", "", "NNNNWWWNNN")
        symbolList(20) = New BarcodeSymbols(20, "K", "", "WNNNNNNWWN")
        symbolList(21) = New BarcodeSymbols(21, "L", "", "NNWNNNNWWN")
        symbolList(22) = New BarcodeSymbols(22, "M", "", "WNWNNNNWNN")
        symbolList(23) = New BarcodeSymbols(23, "N", "", "NNNNWNNWWN")
        symbolList(24) = New BarcodeSymbols(24, "O", "", "WNNNWNNWNN")
        symbolList(25) = New BarcodeSymbols(25, "P", "", "NNWNWNNWNN")
        symbolList(26) = New BarcodeSymbols(26, "Q", "", "NNNNNNWWWN")
        symbolList(27) = New BarcodeSymbols(27, "R", "", "WNNNNNWWNN")
        symbolList(28) = New BarcodeSymbols(28, "S", "", "NNWNNNWWNN")
        symbolList(29) = New BarcodeSymbols(29, "T", "", "NNNNWNWWNN")
        symbolList(30) = New BarcodeSymbols(30, "U", "", "WWNNNNNNWN")
        symbolList(31) = New BarcodeSymbols(31, "V", "", "NWWNNNNNWN")
        symbolList(32) = New BarcodeSymbols(32, "W", "", "WWWNNNNNNN")
        symbolList(33) = New BarcodeSymbols(33, "X", "", "NWNNWNNNWN")
        symbolList(34) = New BarcodeSymbols(34, "Y", "", "WWNNWNNNNN")
        symbolList(35) = New BarcodeSymbols(35, "Z", "", "NWWNWNNNNN")
        symbolList(36) = New BarcodeSymbols(36, "-", "", "NWNNNNWNWN")
        symbolList(37) = New BarcodeSymbols(37, ".", "", "WWNNNNWNNN")
        symbolList(38) = New BarcodeSymbols(38, "$", "", "NWNWNWNNNN")
        symbolList(39) = New BarcodeSymbols(39, "/", "", "NWNWNNNWNN")
        symbolList(40) = New BarcodeSymbols(40, "+", "", "NWNNNWNWNN")
        symbolList(41) = New BarcodeSymbols(41, "%", "", "NNNWNWNWNN")
        ' The star keeps Value -1 but is stored like a data symbol. A star pattern met in the
        ' middle of the stream therefore decodes to the text "*" instead of failing the lookup.
        symbolList(42) = New BarcodeSymbols(-1, "*", "", "NWNNWNWNNN")
        ' Space, the one Code 39 data character the list lacked.
        symbolList(43) = New BarcodeSymbols(43, " ", "", "NWWNNNWNNN")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 43
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, "", symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        ' The start needs no hash entry because DecodeNarrow compares it as a string against the
        ' first ten letters. It repeats the pattern already stored at entry 42, and that entry is
        ' added through Add only once.
        StartSymbolA = New BarcodeSymbols(-1, "*", "", "NWNNWNWNNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")
        ' Nine letters long. Once ten or fewer letters remain, DecodeNarrow compares only the next
        ' nine, and any letters after them are ignored.
        StopSymbolA = New BarcodeSymbols(-1, "*", "", "NWNNWNWNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 10
    End Sub

    ''' <summary>
    ''' Builds Interleaved 2 of 5 as a table of digit pairs. Each of the 100 entries is a ten-letter
    ''' pattern made from two five-letter digit patterns, with Value and Text set to the two-digit
    ''' number. Decoding therefore yields two digits per chunk, and SymbolLength is 10.
    ''' </summary>
    Private Sub Create25ILVSymbolTable()
        Dim symbolList(9) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "", "NNWWN")
        symbolList(1) = New BarcodeSymbols(1, "1", "", "WNNNW")
        symbolList(2) = New BarcodeSymbols(2, "2", "", "NWNNW")
        symbolList(3) = New BarcodeSymbols(3, "3", "", "WWNNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "", "NNWNW")
        symbolList(5) = New BarcodeSymbols(5, "5", "", "WNWNN")
        symbolList(6) = New BarcodeSymbols(6, "6", "", "NWWNN")
        symbolList(7) = New BarcodeSymbols(7, "7", "", "NNNWW")
        symbolList(8) = New BarcodeSymbols(8, "8", "", "WNNWN")
        symbolList(9) = New BarcodeSymbols(9, "9", "", "NWNWN")

        Dim charIndex As Integer
        Dim entry As BarcodeSymbols
        Dim pairEncoding As String
        Dim first As Integer
        For first = 0 To 9
            Dim second As Integer
            For second = 0 To 9
                'Interleave the bars of the first digit with the spaces of the second digit
                pairEncoding = ""
                ' Worked example: first = 3 ("WWNNN") and second = 7 ("NNNWW") give the letter
                ' pairs WN, WN, NN, NW, NW. The key "WNWNNNNWNW" thus maps to Value 37 and Text
                ' "37".
                For charIndex = 0 To 4
                    pairEncoding &= CStr(symbolList(first).Encoding.Chars(charIndex))
                    pairEncoding &= CStr(symbolList(second).Encoding.Chars(charIndex))
                Next
                ' The "00" format keeps a leading zero, so first = 0 and second = 5 store Text
                ' "05", and decoding returns both digits.
                entry = New BarcodeSymbols(first * 10 + second, Format(first * 10 + second, "00"), "", pairEncoding)
                hash.Add(entry.Encoding, entry)
            Next
        Next

        ' A four-letter start and a three-letter stop, of which only the stop goes into hash. A
        ' two-pair stream is 4 + 20 + 3 = 27 letters, which passes the MinBarCount check of 23.
        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")
        StopSymbolA = New BarcodeSymbols(-1, "Start", "", "WNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        ' Every pair key has ten letters, so the final three-letter lookup in DecodeNarrow can
        ' match only this stop.
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 10
    End Sub

    ''' <summary>
    ''' Builds Code 93: 48 six-letter patterns, including the four whose text is "($)", "(%)", "(/)"
    ''' and "(+)". Decode93 reads six-letter chunks and, once six or fewer letters remain, looks up
    ''' the one-letter stop. The Parity values are copied into the stored entries.
    ''' </summary>
    Private Sub CreateCode93SymbolTable()
        Dim symbolList(47) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "", "NVNNNW")
        symbolList(1) = New BarcodeSymbols(1, "1", "", "NNNWNV")
        symbolList(2) = New BarcodeSymbols(2, "2", "", "NNNVNW")
        symbolList(3) = New BarcodeSymbols(3, "3", "", "NNNMNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "", "NWNNNV")
        symbolList(5) = New BarcodeSymbols(5, "5", "", "NWNWNW")
        symbolList(6) = New BarcodeSymbols(6, "6", "", "NWNVNN")
        symbolList(7) = New BarcodeSymbols(7, "7", "", "NNNNNM")
        symbolList(8) = New BarcodeSymbols(8, "8", "", "NVNWNN")
        symbolList(9) = New BarcodeSymbols(9, "9", "", "NMNNNN")
        symbolList(10) = New BarcodeSymbols(10, "A", "", "WNNNNV")
        symbolList(11) = New BarcodeSymbols(11, "B", "", "WNNWNW")
        symbolList(12) = New BarcodeSymbols(12, "C", "", "WNNVNN")
        symbolList(13) = New BarcodeSymbols(13, "D", "", "WWNNNW")
        symbolList(14) = New BarcodeSymbols(14, "E", "", "WWNWNN")
        symbolList(15) = New BarcodeSymbols(15, "F", "", "WVNNNN")
        symbolList(16) = New BarcodeSymbols(16, "G", "", "NNWNNV")
        symbolList(17) = New BarcodeSymbols(17, "H", "", "NNWWNW")
        symbolList(18) = New BarcodeSymbols(18, "I", "", "NNWVNN")
        symbolList(19) = New BarcodeSymbols(19, "J", "", "NWWNNW")
        symbolList(20) = New BarcodeSymbols(20, "K", "", "NVWNNN")
        symbolList(21) = New BarcodeSymbols(21, "L", "", "NNNNWV")
        symbolList(22) = New BarcodeSymbols(22, "M", "", "NNNWWW")
        symbolList(23) = New BarcodeSymbols(23, "N", "", "NNNVWN")
        symbolList(24) = New BarcodeSymbols(24, "O", "", "NWNNWW")
        symbolList(25) = New BarcodeSymbols(25, "P", "", "NVNNWN")
        symbolList(26) = New BarcodeSymbols(26, "Q", "", "WNWNNW")
        symbolList(27) = New BarcodeSymbols(27, "R", "", "WNWWNN")
        symbolList(28) = New BarcodeSymbols(28, "S", "", "WNNNWW")
        symbolList(29) = New BarcodeSymbols(29, "T", "", "WNNWWN")
        symbolList(30) = New BarcodeSymbols(30, "U", "", "WWNNWN")
        symbolList(31) = New BarcodeSymbols(31, "V", "", "WWWNNN")
        symbolList(32) = New BarcodeSymbols(32, "W", "", "NNWNWW")
        symbolList(33) = New BarcodeSymbols(33, "X", "", "NNWWWN")
        symbolList(34) = New BarcodeSymbols(34, "Y", "", "NWWNWN")
        symbolList(35) = New BarcodeSymbols(35, "Z", "", "NWVNNN")
        symbolList(36) = New BarcodeSymbols(36, "-", "", "NWNNVN")
        symbolList(37) = New BarcodeSymbols(37, ".", "", "VNNNNW")
        symbolList(38) = New BarcodeSymbols(38, " ", "", "VNNWNN")
        symbolList(39) = New BarcodeSymbols(39, "$", "", "VWNNNN")
        symbolList(40) = New BarcodeSymbols(40, "/", "", "NNWNVN")
        symbolList(41) = New BarcodeSymbols(41, "+", "", "NNVNWN")
        symbolList(42) = New BarcodeSymbols(42, "%", "", "WNNNVN")
        symbolList(43) = New BarcodeSymbols(43, "($)", "", "NWNWWN")
        symbolList(44) = New BarcodeSymbols(44, "(%)", "", "VNWNNN")
        symbolList(45) = New BarcodeSymbols(45, "(/)", "", "VNNNWN")
        symbolList(46) = New BarcodeSymbols(46, "(+)", "", "NWWWNN")
        ' Shares its encoding with the start pattern. The start sequence met after the first chunk
        ' therefore decodes to empty text instead of ending the scan.
        symbolList(47) = New BarcodeSymbols(46, "", "", "NNNNMN")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 47
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, symbolList(idx).Parity, symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        ' Decode93 matches this as a string before its loop and then skips it.
        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNNNMN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "****")
        ' A one-letter stop. Decode93 reads six-letter chunks while more than six letters remain,
        ' then looks up only the next letter. An "N" at that point ends the decode successfully,
        ' because no other key has one letter.
        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "N")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 6
        BarWidths = 4
    End Sub

    ''' <summary>
    ''' Builds the EAN-8 table, which has the same 40 entries as EAN-13. These are twenty
    ''' four-letter digit patterns tagged with parity "o" or "e", ten seven-digit strings tagged
    ''' "a", and ten o/e parity patterns whose Text is a digit. DecodeEAN matches its four-letter
    ''' chunks against the first group and looks up its collected parity letters in the last.
    ''' </summary>
    Private Sub CreateEAN8SymbolTable()
        Dim symbolList(39) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "o", "VWNN")
        symbolList(1) = New BarcodeSymbols(1, "1", "o", "WWWN")
        symbolList(2) = New BarcodeSymbols(2, "2", "o", "WNWW")
        symbolList(3) = New BarcodeSymbols(3, "3", "o", "NMNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "o", "NNVW")
        symbolList(5) = New BarcodeSymbols(5, "5", "o", "NWVN")
        symbolList(6) = New BarcodeSymbols(6, "6", "o", "NNNM")
        symbolList(7) = New BarcodeSymbols(7, "7", "o", "NVNW")
        symbolList(8) = New BarcodeSymbols(8, "8", "o", "NWNV")
        symbolList(9) = New BarcodeSymbols(9, "9", "o", "VNNW")
        symbolList(10) = New BarcodeSymbols(10, "0", "e", "NNWV")
        symbolList(11) = New BarcodeSymbols(11, "1", "e", "NWWW")
        symbolList(12) = New BarcodeSymbols(12, "2", "e", "WWNW")
        symbolList(13) = New BarcodeSymbols(13, "3", "e", "NNMN")
        symbolList(14) = New BarcodeSymbols(14, "4", "e", "WVNN")
        symbolList(15) = New BarcodeSymbols(15, "5", "e", "NVWN")
        symbolList(16) = New BarcodeSymbols(16, "6", "e", "MNNN")
        symbolList(17) = New BarcodeSymbols(17, "7", "e", "WNVN")
        symbolList(18) = New BarcodeSymbols(18, "8", "e", "VNWN")
        symbolList(19) = New BarcodeSymbols(19, "9", "e", "WNNV")
        ' Keyed by seven-character strings. DecodeEAN reads only four-letter chunks and a
        ' five-letter center, so it never returns these entries.
        symbolList(20) = New BarcodeSymbols(20, "0", "a", "1110010")
        symbolList(21) = New BarcodeSymbols(21, "1", "a", "1100110")
        symbolList(22) = New BarcodeSymbols(22, "2", "a", "1101100")
        symbolList(23) = New BarcodeSymbols(23, "3", "a", "1000010")
        symbolList(24) = New BarcodeSymbols(24, "4", "a", "1011100")
        symbolList(25) = New BarcodeSymbols(25, "5", "a", "1001110")
        symbolList(26) = New BarcodeSymbols(26, "6", "a", "1010000")
        symbolList(27) = New BarcodeSymbols(27, "7", "a", "1000100")
        symbolList(28) = New BarcodeSymbols(28, "8", "a", "1001000")
        symbolList(29) = New BarcodeSymbols(29, "9", "a", "1110100")
        ' Keyed by a six-letter o/e pattern. At the center guard, DecodeEAN looks up the parities
        ' of the left-half digits here and takes Text as the implied leading digit. Example: left
        ' parities "oeooee" find entry 34 and give "4".
        symbolList(30) = New BarcodeSymbols(30, "0", "", "oooooo")
        symbolList(31) = New BarcodeSymbols(31, "1", "", "ooeoee")
        symbolList(32) = New BarcodeSymbols(32, "2", "", "ooeeoe")
        symbolList(33) = New BarcodeSymbols(33, "3", "", "ooeeeo")
        symbolList(34) = New BarcodeSymbols(34, "4", "", "oeooee")
        symbolList(35) = New BarcodeSymbols(35, "5", "", "oeeooe")
        symbolList(36) = New BarcodeSymbols(36, "6", "", "oeeeoo")
        symbolList(37) = New BarcodeSymbols(37, "7", "", "oeoeoe")
        symbolList(38) = New BarcodeSymbols(38, "8", "", "oeoeeo")
        symbolList(39) = New BarcodeSymbols(39, "9", "", "oeeoeo")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 39
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, symbolList(idx).Parity, symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        ' Five letters, one more than a digit chunk. DecodeEAN compares against it whenever a
        ' four-letter chunk is not found in hash.
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "NNNNN")
        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "NNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 4
        ' 37 = 4 digits × 4 letters + center 5 + 4 digits × 4 letters. DecodeEAN accepts only
        ' inputs of exactly 3 + 37 + 3 = 43 letters.
        BarcodeLength = 37
        BarWidths = 4
    End Sub

    ''' <summary>
    ''' Builds the table used for both EAN-13 and UPC-A. It matches the EAN-8 table in every entry
    ''' and size except BarcodeLength.
    ''' </summary>
    Private Sub CreateEAN13SymbolTable()
        Dim symbolList(39) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "o", "VWNN")
        symbolList(1) = New BarcodeSymbols(1, "1", "o", "WWWN")
        symbolList(2) = New BarcodeSymbols(2, "2", "o", "WNWW")
        symbolList(3) = New BarcodeSymbols(3, "3", "o", "NMNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "o", "NNVW")
        symbolList(5) = New BarcodeSymbols(5, "5", "o", "NWVN")
        symbolList(6) = New BarcodeSymbols(6, "6", "o", "NNNM")
        symbolList(7) = New BarcodeSymbols(7, "7", "o", "NVNW")
        symbolList(8) = New BarcodeSymbols(8, "8", "o", "NWNV")
        symbolList(9) = New BarcodeSymbols(9, "9", "o", "VNNW")
        symbolList(10) = New BarcodeSymbols(10, "0", "e", "NNWV")
        symbolList(11) = New BarcodeSymbols(11, "1", "e", "NWWW")
        symbolList(12) = New BarcodeSymbols(12, "2", "e", "WWNW")
        symbolList(13) = New BarcodeSymbols(13, "3", "e", "NNMN")
        symbolList(14) = New BarcodeSymbols(14, "4", "e", "WVNN")
        symbolList(15) = New BarcodeSymbols(15, "5", "e", "NVWN")
        symbolList(16) = New BarcodeSymbols(16, "6", "e", "MNNN")
        symbolList(17) = New BarcodeSymbols(17, "7", "e", "WNVN")
        symbolList(18) = New BarcodeSymbols(18, "8", "e", "VNWN")
        symbolList(19) = New BarcodeSymbols(19, "9", "e", "WNNV")
        symbolList(20) = New BarcodeSymbols(20, "0", "a", "1110010")
        symbolList(21) = New BarcodeSymbols(21, "1", "a", "1100110")
        symbolList(22) = New BarcodeSymbols(22, "2", "a", "1101100")
        symbolList(23) = New BarcodeSymbols(23, "3", "a", "1000010")
        symbolList(24) = New BarcodeSymbols(24, "4", "a", "1011100")
        symbolList(25) = New BarcodeSymbols(25, "5", "a", "1001110")
        symbolList(26) = New BarcodeSymbols(26, "6", "a", "1010000")
        symbolList(27) = New BarcodeSymbols(27, "7", "a", "1000100")
        symbolList(28) = New BarcodeSymbols(28, "8", "a", "1001000")
        symbolList(29) = New BarcodeSymbols(29, "9", "a", "1110100")
        symbolList(30) = New BarcodeSymbols(30, "0", "", "oooooo")
        symbolList(31) = New BarcodeSymbols(31, "1", "", "ooeoee")
        symbolList(32) = New BarcodeSymbols(32, "2", "", "ooeeoe")
        symbolList(33) = New BarcodeSymbols(33, "3", "", "ooeeeo")
        symbolList(34) = New BarcodeSymbols(34, "4", "", "oeooee")
        symbolList(35) = New BarcodeSymbols(35, "5", "", "oeeooe")
        symbolList(36) = New BarcodeSymbols(36, "6", "", "oeeeoo")
        symbolList(37) = New BarcodeSymbols(37, "7", "", "oeoeoe")
        symbolList(38) = New BarcodeSymbols(38, "8", "", "oeoeeo")
        symbolList(39) = New BarcodeSymbols(39, "9", "", "oeeoeo")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 39
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, symbolList(idx).Parity, symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "NNNNN")
        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "NNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 4
        ' 53 = 6 digits × 4 letters + center 5 + 6 digits × 4 letters, so a full EAN-13 or UPC-A
        ' input is exactly 3 + 53 + 3 = 59 letters.
        BarcodeLength = 53
        BarWidths = 4
    End Sub

    ''' <summary>
    ''' Builds Codabar: sixteen seven-letter data patterns and four start/stop patterns, A to D.
    ''' Unlike the other builders, it puts no stop into hash, because DecodeCodabar compares starts
    ''' and stops as strings. None of the four equals a data pattern, so meeting one ends the data
    ''' scan.
    ''' </summary>
    Private Sub CreateCodabarSymbolTable()
        Dim symbolList(15) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, "0", "", "NNNNNWW")
        symbolList(1) = New BarcodeSymbols(1, "1", "", "NNNNWWN")
        symbolList(2) = New BarcodeSymbols(2, "2", "", "NNNWNNW")
        symbolList(3) = New BarcodeSymbols(3, "3", "", "WWNNNNN")
        symbolList(4) = New BarcodeSymbols(4, "4", "", "NNWNNWN")
        symbolList(5) = New BarcodeSymbols(5, "5", "", "WNNNNWN")
        symbolList(6) = New BarcodeSymbols(6, "6", "", "NWNNNNW")
        symbolList(7) = New BarcodeSymbols(7, "7", "", "NWNNWNN")
        symbolList(8) = New BarcodeSymbols(8, "8", "", "NWWNNNN")
        symbolList(9) = New BarcodeSymbols(9, "9", "", "WNNWNNN")
        symbolList(10) = New BarcodeSymbols(10, "-", "", "NNNWWNN")
        symbolList(11) = New BarcodeSymbols(11, "$", "", "NNWWNNN")
        symbolList(12) = New BarcodeSymbols(12, ":", "", "WNNNWNW")
        symbolList(13) = New BarcodeSymbols(13, "/", "", "WNWNNNW")
        symbolList(14) = New BarcodeSymbols(14, ".", "", "WNWNWNN")
        symbolList(15) = New BarcodeSymbols(15, "+", "", "NNWNWNW")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 15
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, "", symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        ' The same four patterns serve as start and stop. A stream may start with one letter and
        ' stop with another, and DecodeCodabar returns both letters around the data.
        StartSymbolA = New BarcodeSymbols(-1, "A", "", "NNWWNWN")
        StartSymbolB = New BarcodeSymbols(-1, "B", "", "NWNWNNW")
        StartSymbolC = New BarcodeSymbols(-1, "C", "", "NNNWNWW")
        StartSymbolD = New BarcodeSymbols(-1, "D", "", "NNNWWWN")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "N")
        StopSymbolA = New BarcodeSymbols(-1, "A", "", "NNWWNWN")
        StopSymbolB = New BarcodeSymbols(-1, "B", "", "NWNWNNW")
        StopSymbolC = New BarcodeSymbols(-1, "C", "", "NNNWNWW")
        StopSymbolD = New BarcodeSymbols(-1, "D", "", "NNNWWWN")
        ' SymbolLength 7 is the chunk size. DecodeCodabar also skips one letter after the start
        ' and after each data symbol.
        SymbolLength = 7
    End Sub

    ''' <summary>
    ''' Builds Code 128: 103 six-letter patterns, each carrying three texts. Text is used for code
    ''' set A, Text1 for set B and Text2 for set C, and Decode128 picks among them by the active
    ''' set. Three starts choose the initial set. The stop is split into a six-letter body and a
    ''' one-letter tail, and both go into hash.
    ''' </summary>
    Private Sub CreateCode128SymbolTable()
        Dim symbolList(102) As BarcodeSymbols
        symbolList(0) = New BarcodeSymbols(0, " ", " ", "00", "", "WNWWWW")
        symbolList(1) = New BarcodeSymbols(1, "!", "!", "01", "", "WWWNWW")
        symbolList(2) = New BarcodeSymbols(2, """", """", "02", "", "WWWWWN")
        symbolList(3) = New BarcodeSymbols(3, "#", "#", "03", "", "NWNWWV")
        symbolList(4) = New BarcodeSymbols(4, "$", "$", "04", "", "NWNVWW")
        symbolList(5) = New BarcodeSymbols(5, "%", "%", "05", "", "NVNWWW")
        symbolList(6) = New BarcodeSymbols(6, "&", "&", "06", "", "NWWWNV")
        symbolList(7) = New BarcodeSymbols(7, "'", "'", "07", "", "NWWVNW")
        symbolList(8) = New BarcodeSymbols(8, "(", "(", "08", "", "NVWWNW")
        symbolList(9) = New BarcodeSymbols(9, ")", ")", "09", "", "WWNWNV")
        symbolList(10) = New BarcodeSymbols(10, "*", "*", "10", "", "WWNVNW")
        symbolList(11) = New BarcodeSymbols(11, "+", "+", "11", "", "WVNWNW")
        symbolList(12) = New BarcodeSymbols(12, ",", ",", "12", "", "NNWWVW")
        symbolList(13) = New BarcodeSymbols(13, "-", "-", "13", "", "NWWNVW")
        symbolList(14) = New BarcodeSymbols(14, ".", ".", "14", "", "NWWWVN")
        symbolList(15) = New BarcodeSymbols(15, "/", "/", "15", "", "NNVWWW")
        symbolList(16) = New BarcodeSymbols(16, "0", "0", "16", "", "NWVNWW")
        symbolList(17) = New BarcodeSymbols(17, "1", "1", "17", "", "NWVWWN")
        symbolList(18) = New BarcodeSymbols(18, "2", "2", "18", "", "WWVWNN")
        symbolList(19) = New BarcodeSymbols(19, "3", "3", "19", "", "WWNNVW")
        symbolList(20) = New BarcodeSymbols(20, "4", "4", "20", "", "WWNWVN")
        symbolList(21) = New BarcodeSymbols(21, "5", "5", "21", "", "WNVWNW")
        symbolList(22) = New BarcodeSymbols(22, "6", "6", "22", "", "WWVNNW")
        symbolList(23) = New BarcodeSymbols(23, "7", "7", "23", "", "VNWNVN")
        symbolList(24) = New BarcodeSymbols(24, "8", "8", "24", "", "VNNWWW")
        symbolList(25) = New BarcodeSymbols(25, "9", "9", "25", "", "VWNNWW")
        symbolList(26) = New BarcodeSymbols(26, ":", ":", "26", "", "VWNWWN")
        symbolList(27) = New BarcodeSymbols(27, ";", ";", "27", "", "VNWWNW")
        symbolList(28) = New BarcodeSymbols(28, "<", "<", "28", "", "VWWNNW")
        symbolList(29) = New BarcodeSymbols(29, "=", "=", "29", "", "VWWWNN")
        symbolList(30) = New BarcodeSymbols(30, ">", ">", "30", "", "WNWNWV")
        symbolList(31) = New BarcodeSymbols(31, "?", "?", "31", "", "WNWVWN")
        symbolList(32) = New BarcodeSymbols(32, "@", "@", "32", "", "WVWNWN")
        symbolList(33) = New BarcodeSymbols(33, "A", "A", "33", "", "NNNVWV")
        symbolList(34) = New BarcodeSymbols(34, "B", "B", "34", "", "NVNNWV")
        symbolList(35) = New BarcodeSymbols(35, "C", "C", "35", "", "NVNVWN")
        symbolList(36) = New BarcodeSymbols(36, "D", "D", "36", "", "NNWVNV")
        symbolList(37) = New BarcodeSymbols(37, "E", "E", "37", "", "NVWNNV")
        symbolList(38) = New BarcodeSymbols(38, "F", "F", "38", "", "NVWVNN")
        symbolList(39) = New BarcodeSymbols(39, "G", "G", "39", "", "WNNVNV")
        symbolList(40) = New BarcodeSymbols(40, "H", "H", "40", "", "WVNNNV")
        symbolList(41) = New BarcodeSymbols(41, "I", "I", "41", "", "WVNVNN")
        symbolList(42) = New BarcodeSymbols(42, "J", "J", "42", "", "NNWNVV")
        symbolList(43) = New BarcodeSymbols(43, "K", "K", "43", "", "NNWVVN")
        symbolList(44) = New BarcodeSymbols(44, "L", "L", "44", "", "NVWNVN")
        symbolList(45) = New BarcodeSymbols(45, "M", "M", "45", "", "NNVNWV")
        symbolList(46) = New BarcodeSymbols(46, "N", "N", "46", "", "NNVVWN")
        symbolList(47) = New BarcodeSymbols(47, "O", "O", "47", "", "NVVNWN")
        symbolList(48) = New BarcodeSymbols(48, "P", "P", "48", "", "VNVNWN")
        symbolList(49) = New BarcodeSymbols(49, "Q", "Q", "49", "", "WNNVVN")
        symbolList(50) = New BarcodeSymbols(50, "R", "R", "50", "", "WVNNVN")
        symbolList(51) = New BarcodeSymbols(51, "S", "S", "51", "", "WNVNNV")
        symbolList(52) = New BarcodeSymbols(52, "T", "T", "52", "", "WNVVNN")
        symbolList(53) = New BarcodeSymbols(53, "U", "U", "53", "", "WNVNVN")
        symbolList(54) = New BarcodeSymbols(54, "V", "V", "54", "", "VNNNWV")
        symbolList(55) = New BarcodeSymbols(55, "W", "W", "55", "", "VNNVWN")
        symbolList(56) = New BarcodeSymbols(56, "X", "X", "56", "", "VVNNWN")
        symbolList(57) = New BarcodeSymbols(57, "Y", "Y", "57", "", "VNWNNV")
        symbolList(58) = New BarcodeSymbols(58, "Z", "Z", "58", "", "VNWVNN")
        symbolList(59) = New BarcodeSymbols(59, "[", "[", "59", "", "VVWNNN")
        symbolList(60) = New BarcodeSymbols(60, "\", "\", "60", "", "VNMNNN")
        symbolList(61) = New BarcodeSymbols(61, "]", "]", "61", "", "WWNMNN")
        symbolList(62) = New BarcodeSymbols(62, "^", "^", "62", "", "MVNNNN")
        symbolList(63) = New BarcodeSymbols(63, "_", "_", "63", "", "NNNWWM")
        ' From here on, set A yields control-code names such as "NUL" while set B yields
        ' lower-case characters. Decode128 appends the name string itself, not a control
        ' character.
        symbolList(64) = New BarcodeSymbols(64, "NUL", "`", "64", "", "NNNMWW")
        symbolList(65) = New BarcodeSymbols(65, "SOH", "a", "65", "", "NWNNWM")
        symbolList(66) = New BarcodeSymbols(66, "STX", "b", "66", "", "NWNMWN")
        symbolList(67) = New BarcodeSymbols(67, "ETX", "c", "67", "", "NMNNWW")
        symbolList(68) = New BarcodeSymbols(68, "EOT", "d", "68", "", "NMNWWN")
        symbolList(69) = New BarcodeSymbols(69, "ENQ", "e", "69", "", "NNWWNM")
        symbolList(70) = New BarcodeSymbols(70, "ACK", "f", "70", "", "NNWMNW")
        symbolList(71) = New BarcodeSymbols(71, "BEL", "g", "71", "", "NWWNNM")
        symbolList(72) = New BarcodeSymbols(72, "BS", "h", "72", "", "NWWMNN")
        symbolList(73) = New BarcodeSymbols(73, "HT", "i", "73", "", "NMWNNW")
        symbolList(74) = New BarcodeSymbols(74, "LF", "j", "74", "", "NMWWNN")
        symbolList(75) = New BarcodeSymbols(75, "VT", "k", "75", "", "WMNWNN")
        symbolList(76) = New BarcodeSymbols(76, "FF", "l", "76", "", "WWNNNM")
        symbolList(77) = New BarcodeSymbols(77, "CR", "m", "77", "", "MNVNNN")
        symbolList(78) = New BarcodeSymbols(78, "SO", "n", "78", "", "WMNNNW")
        symbolList(79) = New BarcodeSymbols(79, "SI", "o", "79", "", "NVMNNN")
        symbolList(80) = New BarcodeSymbols(80, "DLE", "p", "80", "", "NNNWMW")
        symbolList(81) = New BarcodeSymbols(81, "DC1", "q", "81", "", "NWNNMW")
        symbolList(82) = New BarcodeSymbols(82, "DC2", "r", "82", "", "NWNWMN")
        symbolList(83) = New BarcodeSymbols(83, "DC3", "s", "83", "", "NNMWNW")
        symbolList(84) = New BarcodeSymbols(84, "DC4", "t", "84", "", "NWMNNW")
        symbolList(85) = New BarcodeSymbols(85, "NAK", "u", "85", "", "NWMWNN")
        symbolList(86) = New BarcodeSymbols(86, "SYN", "v", "86", "", "MNNWNW")
        symbolList(87) = New BarcodeSymbols(87, "ETB", "w", "87", "", "MWNNNW")
        symbolList(88) = New BarcodeSymbols(88, "CAN", "x", "88", "", "MWNWNN")
        symbolList(89) = New BarcodeSymbols(89, "EM", "y", "89", "", "WNWNMN")
        symbolList(90) = New BarcodeSymbols(90, "SUB", "z", "90", "", "WNMNWN")
        symbolList(91) = New BarcodeSymbols(91, "ESC", "{", "91", "", "MNWNWN")
        symbolList(92) = New BarcodeSymbols(92, "FS", "|", "92", "", "NNNNMV")
        symbolList(93) = New BarcodeSymbols(93, "GS", "}", "93", "", "NNNVMN")
        symbolList(94) = New BarcodeSymbols(94, "RS", "~", "94", "", "NVNNMN")
        symbolList(95) = New BarcodeSymbols(95, "US", "DEL", "95", "", "NNMNNV")
        symbolList(96) = New BarcodeSymbols(96, "FNC3", "FNC3", "96", "", "NNMVNN")
        symbolList(97) = New BarcodeSymbols(97, "FNC2", "FNC2", "97", "", "MNNNNV")
        symbolList(98) = New BarcodeSymbols(98, "SHIFT", "SHIFT", "98", "", "MNNVNN")
        ' The text is "Code C" in all three sets, so this symbol switches Decode128 to set C from
        ' any set.
        symbolList(99) = New BarcodeSymbols(99, "Code C", "Code C", "99", "", "NNVNMN")
        ' In sets A and C this entry switches to set B. In set B its text is "FNC4", which
        ' Decode128 appends literally.
        symbolList(100) = New BarcodeSymbols(100, "Code B", "FNC4", "Code B", "", "NNMNVN")
        ' In sets B and C this entry switches to set A. In set A it yields the text "FNC4".
        symbolList(101) = New BarcodeSymbols(101, "FNC4", "Code A", "Code A", "", "VNNNMN")
        symbolList(102) = New BarcodeSymbols(102, "FNC1", "FNC1", "FNC1", "", "MNNNVN")

        Dim entry As BarcodeSymbols
        Dim idx As Integer
        For idx = 0 To 102
            entry = New BarcodeSymbols(symbolList(idx).Value, symbolList(idx).Text, symbolList(idx).Text1, symbolList(idx).Text2, "", symbolList(idx).Encoding)
            hash.Add(entry.Encoding, entry)
        Next

        ' Compared as strings in the order A, B, C. They are not stored in hash, so a start
        ' pattern met inside the data makes Decode128 return empty.
        StartSymbolA = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNMNW")
        StartSymbolB = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNWNM")
        StartSymbolC = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNWVW")
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "", "", "0")
        ' The body's text is "STOP" in every set, so Decode128 recognises it as an ordinary
        ' six-letter chunk and skips it. The one-letter tail in StopSymbolB is what ends the scan.
        StopSymbolA = New BarcodeSymbols(-1, "STOP", "STOP", "STOP", "", "WVVNNN")
        StopSymbolB = New BarcodeSymbols(-1, "STOP", "STOP", "STOP", "", "W")
        hash(StopSymbolA.Encoding) = StopSymbolA
        hash(StopSymbolB.Encoding) = StopSymbolB
        SymbolLength = 6
        BarWidths = 4
    End Sub

    ''' <summary>
    ''' Sets up the state for one symbology. It creates a fresh case-insensitive hash, then runs one
    ''' Select branch that fills the table, sets the start/stop/center fields and chunk sizes,
    ''' records the type, and sets IsBarcodeBitByBit and PctNWTolerance. The builders must run after
    ''' hash exists because they add to it.
    ''' </summary>
    Friend Sub New(ByVal BarcodeType As BarcodeType)
        '===============================================================================
        'Purpose:   Create the requested barcode specific symbol table
        '
        '===============================================================================

        hash = New System.Collections.Hashtable(System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default)

        ' Every enum member has a branch. ILV2OF5, Code39, Code11 and Codabar set
        ' IsBarcodeBitByBit to False, and the other five set it to True. All types use a tolerance
        ' of 0.47 except EAN8 (1.0) and Code128 (0.5).
        Select Case BarcodeType
            Case BarcodeType.ILV2OF5
                Create25ILVSymbolTable()
                IsBarcodeBitByBit = False
                BarType = BarcodeType.ILV2OF5
                PctNWTolerance = 0.47
            Case BarcodeType.Code39
                CreateCode39SymbolTable()
                IsBarcodeBitByBit = False
                BarType = BarcodeType.Code39
                PctNWTolerance = 0.47
            Case BarcodeType.Code11
                CreateCode11SymbolTable()
                IsBarcodeBitByBit = False
                BarType = BarcodeType.Code11
                PctNWTolerance = 0.47
            Case BarcodeType.Codabar
                CreateCodabarSymbolTable()
                IsBarcodeBitByBit = False
                BarType = BarcodeType.Codabar
                PctNWTolerance = 0.47
            Case BarcodeType.EAN13
                CreateEAN13SymbolTable()
                IsBarcodeBitByBit = True
                BarType = BarcodeType.EAN13
                PctNWTolerance = 0.47
            ' UPC-A reuses the EAN-13 table and differs only in BarType. DecodeEAN uses BarType to
            ' require a leading digit of "0" and to drop that digit from the result.
            Case BarcodeType.UPCA
                CreateEAN13SymbolTable()
                IsBarcodeBitByBit = True
                BarType = BarcodeType.UPCA
                PctNWTolerance = 0.47
            Case BarcodeType.Code93
                CreateCode93SymbolTable()
                IsBarcodeBitByBit = True
                BarType = BarcodeType.Code93
                PctNWTolerance = 0.47
            Case BarcodeType.EAN8
                CreateEAN8SymbolTable()
                IsBarcodeBitByBit = True
                BarType = BarcodeType.EAN8
                PctNWTolerance = 1.0
            Case BarcodeType.Code128
                CreateCode128SymbolTable()
                IsBarcodeBitByBit = True
                BarType = BarcodeType.Code128
                PctNWTolerance = 0.5
        End Select
    End Sub

    ''' <summary>
    ''' Hands the whole stream to one decoder chosen by CodeType, always starting at offset 0. A
    ''' CodeType outside the enum falls through to the empty result.
    ''' </summary>
    Friend Overrides Function Decode(ByVal symbol As String) As String
        '===============================================================================
        'Purpose:   Decode a symbol stream
        '
        '===============================================================================

        If CodeType = BarcodeType.Code128 Then
            Return Decode128(symbol, 0)
        End If
        If CodeType = BarcodeType.Code93 Then
            Return Decode93(symbol, 0)
        End If
        If CodeType = BarcodeType.Codabar Then
            Return DecodeCodabar(symbol, 0)
        End If
        ' Code 39, Interleaved 2 of 5 and Code 11 share DecodeNarrow. That decoder needs only a
        ' single start, a fixed chunk length and a stop found in hash, and all three builders
        ' provide these.
        If CodeType = BarcodeType.Code39 Or _
    CodeType = BarcodeType.ILV2OF5 Or _
    CodeType = BarcodeType.Code11 Then
            Return DecodeNarrow(symbol, 0)
        End If

        ' The three EAN/UPC types share DecodeEAN. The BarType argument selects its final length
        ' and leading-digit rules.
        If CodeType = BarcodeType.EAN13 Then
            Return DecodeEAN(symbol, 0, BarcodeType.EAN13)
        End If
        If CodeType = BarcodeType.EAN8 Then
            Return DecodeEAN(symbol, 0, BarcodeType.EAN8)
        End If
        If CodeType = BarcodeType.UPCA Then
            Return DecodeEAN(symbol, 0, BarcodeType.UPCA)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Matches the start by string compare, then looks up chunks of SymbolLength in hash and
    ''' appends each entry's Text. It succeeds when the letters left after the data are found in
    ''' hash. Example, Interleaved 2 of 5 with 27 letters: the start fills 0–3 and i = 4; 23 remain,
    ''' the chunk gives "37" and i = 14; 13 remain, the second pair is read and i = 24; 3 remain,
    ''' "WNN" is the stop, and four digits are returned.
    ''' </summary>
    Friend Function DecodeNarrow(ByVal symbol As String, ByVal offset As Integer) As String
        '===============================================================================
        'Purpose:   Decode a string of 0/1 characters.
        '
        'Inputs:    Symbol - The string
        '           Offset - The first valid character in String to decode
        'Returns:   String of decoded BarcodeSymbol.Text values from the specified "Offset" of the
        '               input String array
        '===============================================================================

        Dim sb As New System.Text.StringBuilder
        Dim s As String
        Dim symbols As BarcodeSymbols
        Dim i As Integer

        i = offset

        ' The check counts from position 0, not from offset. The start Substring below throws
        ' ArgumentOutOfRangeException if offset leaves too few letters.
        If symbol.Length < MinBarCount Then Return ""

        'Verify that the start symbol is present
        s = symbol.Substring(i, StartSymbolA.Encoding.Length)
        ' ignoreCase True matches the case-insensitive comparison used by hash.
        If String.Compare(s, StartSymbolA.Encoding, True) <> 0 Then Return ""

        'Increment the index past the start symbol
        i += StartSymbolA.Encoding.Length

        Do While i < symbol.Length
            ' Strictly greater: when exactly SymbolLength letters remain, they are treated as the
            ' stop area rather than as another data chunk.
            If symbol.Length - i > SymbolLength Then
                s = symbol.Substring(i, SymbolLength)
                symbols = CType(hash(s), BarcodeSymbols)
                If symbols Is Nothing Then Return ""
                sb.Append(symbols.Text)
                ' The matched key equals s, so this advances by exactly SymbolLength.
                i += symbols.Encoding.Length
            Else
                ' Only the first StopSymbolA.Encoding.Length letters are looked up, and any
                ' letters after them are ignored. Any table entry with that key counts as the
                ' stop.
                If symbol.Length - i >= StopSymbolA.Encoding.Length Then
                    s = symbol.Substring(i, StopSymbolA.Encoding.Length)
                    symbols = CType(hash(s), BarcodeSymbols)
                    If symbols Is Nothing Then
                        Return ""
                    Else
                        'Found the stop symbol return the decoded string
                        Return sb.ToString
                    End If
                Else
                    'i is invalid, the barcode cannot be decoded.
                    Return ""
                End If
            End If
        Loop
        Return ""

    End Function


    ''' <summary>
    ''' Runs the same scan as DecodeNarrow with Code 93 sizes: a six-letter start, six-letter chunks
    ''' and a one-letter stop. An input made of the start, three chunks and the stop is 6 + 18 + 1 =
    ''' 25 letters, enough to pass the MinBarCount check. Every chunk's Text is appended, so the
    ''' entries with text "($)" and the like come back as those strings.
    ''' </summary>
    Friend Function Decode93(ByVal symbol As String, ByVal offset As Integer) As String
        '===============================================================================
        'Purpose:   Decode a string of 0/1 characters.
        '
        'Inputs:    Symbol - The string
        '           Offset - The first valid character in String to decode
        'Returns:   String of decoded BarcodeSymbol.Text values from the specified "Offset" of the
        '               input String array
        '===============================================================================

        Dim sb As New System.Text.StringBuilder
        Dim s As String
        Dim symbols As BarcodeSymbols = Nothing
        Dim i As Integer
        Dim CheckSum As Integer = 0
        Dim CheckSumLength As Integer = 0

        i = offset  'Pointer to the first character of the decoded String

        If symbol.Length < MinBarCount Then Return ""

        'Verify that the start symbol is present
        s = symbol.Substring(i, StartSymbolA.Encoding.Length)
        If String.Compare(s, StartSymbolA.Encoding, True) <> 0 Then Return ""

        'Increment the index past the start symbol
        i += StartSymbolA.Encoding.Length

        Do While i < symbol.Length
            ' Strictly greater, so the last six or fewer letters are left for the stop test. There
            ' only one letter is looked up, and the stop "N" is the only one-letter key.
            If symbol.Length - i > SymbolLength Then
                s = symbol.Substring(i, SymbolLength)
                symbols = CType(hash(s), BarcodeSymbols)
                If symbols Is Nothing Then Return ""
                sb.Append(symbols.Text)
                i += symbols.Encoding.Length
            Else
                'End of loop check the end of symbol is at the end of string for a valid barcode.
                If symbol.Length - i >= StopSymbolA.Encoding.Length Then
                    s = symbol.Substring(i, StopSymbolA.Encoding.Length)
                    symbols = CType(hash(s), BarcodeSymbols)
                    If symbols Is Nothing Then
                        Return ""
                    Else
                        'Found the stop symbol return the decoded string
                        Return sb.ToString
                    End If
                Else
                    'i is invalid, the barcode cannot be decoded.
                    Return ""
                End If

            End If
        Loop
        'Position is past the end of the stream, indicates a mis-decode
        Return ""

    End Function


    ''' <summary>
    ''' Decodes EAN-13, UPC-A and EAN-8 streams. The input must be exactly the start, BarcodeLength
    ''' and stop letters long. Four-letter chunks are looked up as digits and their parity letters
    ''' are collected. The first chunk not in hash must be the five-letter center, where the
    ''' collected parities are looked up to give an implied leading digit. At the stop, BarType
    ''' decides whether that digit is required, rejected or prefixed.
    ''' </summary>
    Friend Function DecodeEAN(ByVal symbol As String, ByVal offset As Integer, ByVal BarType As BarcodeType) As String
        Dim CenterSymbolFound As String = "" 'Not empty "" indicates that a center symbol has been found
        Dim sb As New System.Text.StringBuilder
        Dim ESymbol As BarcodeSymbols
        Dim ESymbolDecoded As String = ""
        Dim ESymbolString As New System.Text.StringBuilder
        Dim s As String
        Dim symbols As BarcodeSymbols
        Dim i As Integer
        Dim CheckSum As Integer = 0 'Place for calculating a check parity sum
        Dim CheckSumLength As Integer = 0
        Dim ParityString As String = ""

        i = offset  'Pointer to the first character of the decoded String

        ' An exact length rather than a minimum, for example 3 + 53 + 3 = 59 for EAN-13. An input
        ' one letter longer or shorter returns empty.
        If symbol.Length <> StartSymbolA.Encoding.Length + BarcodeLength + StopSymbolA.Encoding.Length Then Return ""

        'Verify that the start symbol is present
        s = symbol.Substring(i, StartSymbolA.Encoding.Length)
        If String.Compare(s, StartSymbolA.Encoding, True) <> 0 Then Return ""

        'Increment the index past the start symbol
        i += StartSymbolA.Encoding.Length

        Do While i < symbol.Length
            ' More than four letters left guarantees at least five, so the five-letter center
            ' substring below cannot run past the end.
            If symbol.Length - i > SymbolLength Then
                s = symbol.Substring(i, SymbolLength)
                CenterSymbolFound = symbol.Substring(i, CenterSymbol.Encoding.Length)

                ' A miss here is allowed only when the five letters at i match the center pattern;
                ' otherwise the decode fails.
                symbols = CType(hash(s), BarcodeSymbols)
                If symbols Is Nothing Then
                    If String.Compare(CenterSymbolFound, CenterSymbol.Encoding, True) <> 0 Then Return ""
                    ' At this point ESymbolString holds one parity letter per left-half digit, for
                    ' example "oeooee". A six-letter hit sets the leading digit ("4" here).
                    ' EAN-8's four letters match no key and leave ESymbolDecoded empty.
                    ESymbol = CType(hash(ESymbolString.ToString), BarcodeSymbols)
                    If ESymbol Is Nothing = False Then ESymbolDecoded = ESymbol.Text
                    ' Skips the five center letters and resumes four-letter chunks for the right
                    ' half.
                    i += CenterSymbol.Encoding.Length
                Else
                    sb.Append(symbols.Text)
                    ' Each digit entry carries parity "o" or "e", which is appended here for the
                    ' leading-digit lookup at the center.
                    ESymbolString.Append(symbols.Parity)
                    ParityString &= symbols.Parity
                    i += symbols.Encoding.Length
                End If
            Else
                'End of loop check the end of symbol is at the end of string for a valid barcode.
                If symbol.Length - i >= StopSymbolA.Encoding.Length Then
                    ' The stop "NNN" is in hash. Any other three letters at this point make the
                    ' decode fail.
                    s = symbol.Substring(i, StopSymbolA.Encoding.Length)
                    symbols = CType(hash(s), BarcodeSymbols)
                    If symbols Is Nothing Then
                        Return ""
                    Else
                        ' UPC-A needs the left-half pattern whose Text is "0". Anything else,
                        ' including no match at all, returns empty.
                        If BarType = BarcodeType.UPCA Then
                            If ESymbolDecoded <> "0" Then Return ""
                        End If
                        ' EAN-13 rejects the "0" case that UPC-A accepts. It requires one leading
                        ' digit plus twelve decoded digits, totalling 13. If no parity pattern
                        ' matched, ESymbolDecoded is empty and 0 + 12 fails.
                        If BarType = BarcodeType.EAN13 Then
                            If ESymbolDecoded = "0" Then Return ""
                            If ESymbolDecoded.Length + sb.ToString.Length <> 13 Then
                                Return ""
                            End If
                        End If
                        ' UPC-A lands in the Else and returns its twelve digits without the "0".
                        ' EAN-8 arrives with ESymbolDecoded empty, which is not "0", so an empty
                        ' prefix is added and its eight digits come back unchanged.
                        If ESymbolDecoded <> "0" Then
                            Return ESymbolDecoded & sb.ToString
                        Else
                            Return sb.ToString
                        End If
                    End If

                Else
                    'i is invalid, the barcode cannot be decoded.
                    Return ""
                End If

            End If
        Loop
        'Position is past the end of the stream, indicates a mis-decode
        Return ""

    End Function


    ''' <summary>
    ''' Matches one of four start patterns and scans seven-letter data chunks, each followed by one
    ''' letter that is skipped unchecked. The scan ends at the first chunk that is not a data
    ''' pattern, and one of the four stop patterns must then follow. The start and stop letters are
    ''' kept in the result. Example with 23 letters: start A (0–6), gap 7, "1" (8–14), gap 15, stop
    ''' B (16–22) gives "A1B".
    ''' </summary>
    Friend Function DecodeCodabar(ByVal symbol As String, ByVal offset As Integer) As String
        '===============================================================================
        'Purpose:   Decode a string of 0/1 characters.
        '
        'Inputs:    Symbol - The string
        '           Offset - The first valid character in String to decode
        'Returns:   String of decoded BarcodeSymbol.Text values from the specified "Offset" of the
        '               input String array
        '===============================================================================

        Dim s As String = ""
        Dim s2 As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim BarTypeString As String = ""
        Dim i As Integer = offset
        Dim symbolsCenter As BarcodeSymbols = Nothing
        Dim AllSymbols As BarcodeSymbols = Nothing
        Dim StartSymbolSet As Boolean = False
        Dim SymbolFound As Boolean = False
        Dim MorePossibleSymbols As Boolean = True
        Dim StartText As String = ""
        Dim StopText As String = ""


        ' The check counts from position 0, not from offset. Each start Substring below throws if
        ' offset leaves fewer than seven letters.
        If symbol.Length < MinBarCount Then Return ""
        ' Starts are tried in the order A, B, C, D. The first one whose seven letters match sets
        ' the start text, and StartSymbolSet makes the later tests skip.
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolA.Encoding.Length)
            If String.Compare(s, StartSymbolA.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartText = StartSymbolA.Text
                sb.Append(StartSymbolA.Text)
                ' The extra 1 steps over the letter that follows the start pattern; its value is
                ' never checked.
                i += StartSymbolA.Encoding.Length + 1
            End If
        End If
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolB.Encoding.Length)
            If String.Compare(s, StartSymbolB.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartText = StartSymbolB.Text
                sb.Append(StartSymbolB.Text)
                i += StartSymbolB.Encoding.Length + 1
            End If
        End If
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolC.Encoding.Length)
            If String.Compare(s, StartSymbolC.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartText = StartSymbolC.Text
                sb.Append(StartSymbolC.Text)
                i += StartSymbolC.Encoding.Length + 1
            End If
        End If
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolD.Encoding.Length)
            If String.Compare(s, StartSymbolD.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartText = StartSymbolD.Text
                sb.Append(StartSymbolD.Text)
                i += StartSymbolD.Encoding.Length + 1
            End If
        End If
        ' None of the four starts matched the first seven letters at offset.
        If Not StartSymbolSet Then Return ""

        Do While MorePossibleSymbols
            ' Strictly more than seven letters must remain, so a stop sitting in the last seven
            ' letters is left for the stop tests below.
            If symbol.Length - i > SymbolLength Then
                s = symbol.Substring(i, SymbolLength)

                AllSymbols = CType(hash(s), BarcodeSymbols)
                ' Start/stop patterns are not in hash, so reaching the stop here ends the loop
                ' with i still on it.
                If AllSymbols Is Nothing Then
                    If s2 <> CenterSymbol.Encoding.ToString Then
                        MorePossibleSymbols = False
                    Else
                        i += CenterSymbol.Encoding.Length
                    End If
                Else
                    sb.Append(AllSymbols.Text)
                    ' Steps over the matched chunk and the single letter that follows each data
                    ' symbol.
                    i += AllSymbols.Encoding.Length + 1
                End If
            Else
                MorePossibleSymbols = False
            End If
        Loop

        ' Stops are compared in the order A, B, C, D against the seven letters at i. The first
        ' match appends its letter and returns. Letters after the stop are not checked.
        If Not SymbolFound Then
            If symbol.Length - i >= StopSymbolA.Encoding.Length Then
                s = symbol.Substring(i, StopSymbolA.Encoding.Length)
                If String.Compare(s, StopSymbolA.Encoding, True) <> 0 Then
                    SymbolFound = False
                Else
                    sb.Append(StopSymbolA.Text)
                    Return sb.ToString
                End If
            Else
                SymbolFound = False
            End If
        End If
        If Not SymbolFound Then
            If symbol.Length - i >= StopSymbolB.Encoding.Length Then
                s = symbol.Substring(i, StopSymbolB.Encoding.Length)
                If String.Compare(s, StopSymbolB.Encoding, True) <> 0 Then
                    SymbolFound = False
                Else
                    sb.Append(StopSymbolB.Text)
                    Return sb.ToString
                End If
            Else
                SymbolFound = False
            End If
        End If
        If Not SymbolFound Then
            If symbol.Length - i >= StopSymbolC.Encoding.Length Then
                s = symbol.Substring(i, StopSymbolC.Encoding.Length)
                If String.Compare(s, StopSymbolC.Encoding, True) <> 0 Then
                    SymbolFound = False
                Else
                    sb.Append(StopSymbolC.Text)
                    Return sb.ToString
                End If
            Else
                SymbolFound = False
            End If
        End If
        If Not SymbolFound Then
            If symbol.Length - i >= StopSymbolD.Encoding.Length Then
                s = symbol.Substring(i, StopSymbolD.Encoding.Length)
                If String.Compare(s, StopSymbolD.Encoding, True) <> 0 Then
                    SymbolFound = False
                Else
                    sb.Append(StopSymbolD.Text)
                    Return sb.ToString
                End If
            Else
                SymbolFound = False
            End If
        End If
        ' Reached when no stop matched or fewer than seven letters remained at i.
        If Not SymbolFound Then Return ""

        Return ""

    End Function

    ''' <summary>
    ''' Decodes Code 128. The start pattern picks the code set, and six-letter chunks append the
    ''' text for the active set, with the Code A/B/C symbols switching sets. The six-letter stop
    ''' body is skipped. On the one-letter tail, it returns the text minus the last appended
    ''' symbol's text, which is taken as the check character.
    ''' </summary>
    Friend Function Decode128(ByVal symbol As String, ByVal offset As Integer) As String

        Dim s As String
        Dim symbols As BarcodeSymbols
        Dim CenterSymbolFound As String 'Not empty "" indicates that a center symbol has been found
        Dim sb As New System.Text.StringBuilder    'The decoded string
        Dim sbChecksum As New System.Text.StringBuilder 'The string of parity from symbols.

        Dim i As Integer

        Dim StartSymbolID As String = ""
        Dim SymbolEndSet As Boolean = False
        Dim StartSymbolSet As Boolean = False

        Dim DecodedSymbol As String = ""
        Dim SymbolLen As Integer = 0
        i = offset  'Pointer to the first character of the decoded String

        ' The check counts from position 0, not from offset. The smallest accepted layout with one
        ' data and one check symbol is 6 + 12 + 6 + 1 = 25 letters.
        If symbol.Length < MinBarCount Then Return ""

        'Try for the start symbol A, B, C
        If Not StartSymbolSet Then
            ' Start patterns are compared in the order A, B, C. StartSymbolID records the set
            ' whose text field the loop reads first.
            s = symbol.Substring(i, StartSymbolA.Encoding.Length)
            If String.Compare(s, StartSymbolA.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartSymbolID = "A"
                i += StartSymbolA.Encoding.Length
            End If

        End If
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolB.Encoding.Length)
            If String.Compare(s, StartSymbolB.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartSymbolID = "B"
                i += StartSymbolB.Encoding.Length
            End If
        End If
        If Not StartSymbolSet Then
            s = symbol.Substring(i, StartSymbolC.Encoding.Length)
            If String.Compare(s, StartSymbolC.Encoding, True) <> 0 Then
                StartSymbolSet = False
            Else
                StartSymbolSet = True
                StartSymbolID = "C"
                i += StartSymbolC.Encoding.Length
            End If
        End If
        ' None of the three starts matched the first six letters at offset.
        If Not StartSymbolSet Then Return ""

        Do While i < symbol.Length
            ' Strictly more than six letters. The six-letter stop body is still read as a chunk
            ' because its one-letter tail follows it, leaving only that tail for the final test.
            If symbol.Length - i > SymbolLength Then
                s = symbol.Substring(i, SymbolLength)
                CenterSymbolFound = symbol.Substring(i, CenterSymbol.Encoding.Length)

                symbols = CType(hash(s), BarcodeSymbols)
                If symbols Is Nothing Then
                    ' Any unknown six-letter chunk, including a start pattern, fails the whole
                    ' decode.
                    Return ""
                Else
                    ' Set A reads Text, set B reads Text1 and set C reads Text2. In set C each
                    ' symbol yields a two-digit string such as "37".
                    If StartSymbolID = "A" Then DecodedSymbol = symbols.Text
                    If StartSymbolID = "B" Then DecodedSymbol = symbols.Text1
                    If StartSymbolID = "C" Then DecodedSymbol = symbols.Text2
                    ' A code-switch symbol changes the set for the following chunks and
                    ' contributes no text. The empty DecodedSymbol then sets SymbolLen to 0 below.
                    If DecodedSymbol = "Code A" Then
                        StartSymbolID = "A"
                        DecodedSymbol = ""
                    End If
                    If DecodedSymbol = "Code B" Then
                        StartSymbolID = "B"
                        DecodedSymbol = ""
                    End If
                    If DecodedSymbol = "Code C" Then
                        StartSymbolID = "C"
                        DecodedSymbol = ""
                    End If
                    ' The stop body decodes to "STOP" in every set. Skipping it keeps SymbolLen at
                    ' the length of the symbol before it, the check character.
                    If DecodedSymbol = "STOP" Then
                        'Do Nothing
                    Else
                        ' SymbolLen remembers how many letters the latest symbol added, so the
                        ' stop branch can remove exactly that many.
                        SymbolLen = DecodedSymbol.Length
                        sb.Append(DecodedSymbol)
                        sbChecksum.Append(symbols.Parity)
                    End If
                    ' The matched key equals s, so this advances by six letters.
                    i += symbols.Encoding.Length
                End If
            Else
                'End of loop check the end of symbol is at the end of string for a valid barcode.
                If symbol.Length - i >= StopSymbolB.Encoding.Length Then
                    ' Only one letter, the length of StopSymbolB's encoding, is looked up. The
                    ' tail "W" is a hash key, so finding it ends the decode.
                    s = symbol.Substring(i, StopSymbolB.Encoding.Length)
                    symbols = CType(hash(s), BarcodeSymbols)
                    ' Example in set B: chunks give "H", "i" and a check symbol whose Text1 is
                    ' ",", then the stop body, then "W". sb is "Hi,", SymbolLen is 1 and Mid
                    ' returns "Hi". In set C, a check symbol like "12" makes SymbolLen 2 instead.
                    If symbols Is Nothing Then
                        Return ""
                    Else
                        'Drop the last decoded symbol (the check character) and return the decoded string
                        Return Mid(sb.ToString, 1, sb.Length - SymbolLen)
                    End If
                Else
                    'i is invalid, the barcode cannot be decoded.
                    Return ""
                End If

            End If
        Loop
        'Position is past the end of the stream, indicates a mis-decode
        Return ""

    End Function

End Class
