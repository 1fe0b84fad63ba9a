Namespace Lorbetra
Partial Module clsR2IL
    ''' <summary>
    ''' The tables read back from clsIL2R, one per Unicode block, built the first time a script is
    ''' asked for.
    ''' </summary>
    Private ReadOnly R2ILTables As New Dictionary(Of Integer, Dictionary(Of String, String)())

    Function BengaliTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &H980, Function(s) New clsIL2R().Bengali2Roman(s))
    End Function

    Function DevanagariTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &H900, Function(s) New clsIL2R().Devanagari2Roman(s))
    End Function

    Function GujaratiTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HA80, Function(s) New clsIL2R().Gujarati2Roman(s))
    End Function

    Function PunjabiTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HA00, Function(s) New clsIL2R().Punjabi2Roman(s))
    End Function

    Function KannadaTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HC80, Function(s) New clsIL2R().Kannada2Roman(s))
    End Function

    Function MalayalamTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HD00, Function(s) New clsIL2R().Malayalam2Roman(s))
    End Function

    Function OriyaTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HB00, Function(s) New clsIL2R().Odia2Roman(s))
    End Function

    Function TamilTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HB80, Function(s) New clsIL2R().Tamil2Roman(s))
    End Function

    Function TeluguTrans(ByVal strSource As String, ByVal pb As ProgressBar) As String
        Return RomanToScript(strSource, pb, &HC00, Function(s) New clsIL2R().Telugu2Roman(s))
    End Function

    ''' <summary>
    ''' Runs every letter of the block through the script's clsIL2R function and files its Roman
    ''' form: a form made of ¿ alone marks the virama, one that starts with ¿ is a vowel sign, one
    ''' that ends in the inherent a and loses it before the virama is a consonant, and the rest
    ''' (vowels, M, H, m', the nukta, digits) stand for themselves. Index 0 holds the consonants
    ''' without their a, 1 the vowel signs with "a" for the inherent vowel and "" for the virama,
    ''' 2 the rest. Where two letters give one form, the first in the block is kept.
    ''' </summary>
    Private Function R2ILTable(ByVal base As Integer, ByVal toRoman As Func(Of String, Object)) As Dictionary(Of String, String)()
        If R2ILTables.ContainsKey(base) Then Return R2ILTables(base)
        Dim table() As Dictionary(Of String, String) = {New Dictionary(Of String, String), New Dictionary(Of String, String), New Dictionary(Of String, String)}
        For cp As Integer = base + &H7F To base Step -1
            If CStr(toRoman(ChrW(cp))) = "¿" Then table(1)("") = ChrW(cp)
        Next
        table(1)("a") = ""
        For cp As Integer = base To base + &H7F
            Dim letter As String = ChrW(cp)
            Dim roman As String = CStr(toRoman(letter))
            Dim kind As Integer = 2
            If roman.StartsWith("¿") Then
                kind = 1
                roman = roman.Substring(1)
            ElseIf roman.Length > 1 AndAlso roman.EndsWith("a") AndAlso CStr(toRoman(letter & table(1)(""))) = roman.Substring(0, roman.Length - 1) Then
                kind = 0
                roman = roman.Substring(0, roman.Length - 1)
            End If
            If roman <> "" AndAlso roman.All(Function(c) strRomanset.Contains(c)) AndAlso Not table(kind).ContainsKey(roman) Then table(kind)(roman) = letter
        Next
        R2ILTables(base) = table
        Return table
    End Function

    ''' <summary>
    ''' Reads the Roman text left to right, taking the longest form the table knows at each point.
    ''' A consonant with no vowel after it gets the virama; an apostrophe right after a consonant
    ''' is its nukta. Characters outside strRomanset, and Roman ones the table lacks, are copied.
    ''' The bar advances by one per source character.
    ''' </summary>
    Private Function RomanToScript(ByVal strSource As String, ByVal pb As ProgressBar, ByVal base As Integer, ByVal toRoman As Func(Of String, Object)) As String
        Dim table() As Dictionary(Of String, String) = R2ILTable(base, toRoman)
        Dim result As New System.Text.StringBuilder
        Dim afterConsonant As Boolean = False
        Dim position As Integer = 0
        Do While position < strSource.Length
            Dim length As Integer
            Dim letter As String = Nothing
            Dim kind As Integer = -1
            For length = Math.Min(4, strSource.Length - position) To 1 Step -1
                Dim key As String = strSource.Substring(position, length)
                If Not key.All(Function(c) strRomanset.Contains(c)) Then Continue For
                For Each kind In If(afterConsonant, {1, 0, 2}, {0, 2})
                    If table(kind).TryGetValue(key, letter) Then Exit For
                Next
                If letter IsNot Nothing Then Exit For
            Next
            If letter Is Nothing Then
                length = 1
                kind = 2
                letter = strSource(position)
            End If
            Dim nukta As Boolean = afterConsonant AndAlso strSource(position) = "'" AndAlso letter <> "'"
            If afterConsonant AndAlso kind <> 1 AndAlso Not nukta Then result.Append(table(1)(""))
            result.Append(letter)
            afterConsonant = kind = 0 OrElse nukta
            pb.Increment(length)
            position += length
        Loop
        If afterConsonant Then result.Append(table(1)(""))
        Return result.ToString
    End Function
End Module
End Namespace
