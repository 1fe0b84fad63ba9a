Imports System.Text
Namespace Lorbetra
''' <summary>
''' Converts text in several Indic scripts into one Roman scheme using chained whole-string
''' replacements. Each converter follows the same plan. Vowel signs and the virama become text that
''' starts with the marker ¿. Consonants become their Roman form ending in the inherent a. A final
''' pass deletes every "a¿", which drops the inherent vowel wherever a sign or virama follows; where
''' a nukta apostrophe stands between, "a'¿" becomes "'". None of the functions declares a return
''' type, so each returns an Object holding a String.
''' </summary>
Public Class clsIL2R
    ''' <summary>
    ''' Moves a nukta apostrophe from after a vowel to before it, so that a consonant with nukta
    ''' reads consonant, apostrophe, vowel. For example, Kannada ಜ಼ first becomes "ja'" and leaves
    ''' here as "j'a". It works on the whole finished string, so any listed vowel followed by an
    ''' apostrophe is moved, whatever produced it. Other apostrophes such as "m'" and "ng'a" are
    ''' left alone.
    ''' </summary>
    Private Function NuktaHandler(ByVal strRoman As String)
        strRoman = strRoman.Replace("a'", "'a")
        strRoman = strRoman.Replace("A'", "'A")
        strRoman = strRoman.Replace("ai'", "'ai")
        strRoman = strRoman.Replace("i'", "'i")
        strRoman = strRoman.Replace("I'", "'I")
        ' Two-letter vowels must run before the single-letter rule for their last letter. If "u'"
        ' ran first, "au'" would become "a'u" after the "a'" rule had already passed, and it would
        ' stay split. The same ordering holds for "ai'", "ae'" and "ao'" ahead of "i'", "e'" and
        ' "o'".
        strRoman = strRoman.Replace("au'", "'au")
        strRoman = strRoman.Replace("u'", "'u")
        strRoman = strRoman.Replace("U'", "'U")
        strRoman = strRoman.Replace("x'", "'x")
        strRoman = strRoman.Replace("X'", "'X")
        strRoman = strRoman.Replace("q'", "'q")
        strRoman = strRoman.Replace("Q'", "'Q")
        strRoman = strRoman.Replace("ae'", "'ae")
        strRoman = strRoman.Replace("e'", "'e")
        strRoman = strRoman.Replace("E'", "'E")
        strRoman = strRoman.Replace("ao'", "'ao")
        strRoman = strRoman.Replace("o'", "'o")
        strRoman = strRoman.Replace("O'", "'O")

        Return strRoman
    End Function
    ''' <summary>
    ''' Worked example: ಕಾ becomes "ka" plus "¿A", giving "ka¿A" and then "kA". ಕ್ becomes "ka¿" and
    ''' then "k". A consonant with no sign keeps its a, so ಕ gives "ka". Input that already contains
    ''' ¿ or "a¿" is changed by the same final pass.
    ''' </summary>
    Public Function Kannada2Roman(ByVal strInput As String)
        Dim sb As New StringBuilder
        sb.Append(strInput)
        ' Every key in the sign and letter lists is a single Kannada character and every output is
        ' Latin, so the order within these lists does not change the result. Only the "a¿" pass
        ' and NuktaHandler have to come after all of them.
        sb.Replace("ಾ", "¿A")
        sb.Replace("ಿ", "¿i")
        sb.Replace("ೀ", "¿I")
        sb.Replace("ು", "¿u")
        sb.Replace("ೂ", "¿U")
        sb.Replace("ೃ", "¿x")
        sb.Replace("ೄ", "¿X")
        sb.Replace("ೢ", "¿q")
        sb.Replace("ೣ", "¿Q")
        sb.Replace("ೆ", "¿e")
        sb.Replace("ೇ", "¿E")
        sb.Replace("ೈ", "¿ai")
        sb.Replace("ೊ", "¿o")
        sb.Replace("ೋ", "¿O")
        sb.Replace("ೌ", "¿au")
        ' Virama becomes a bare marker, so a conjunct such as ಕ್ಕ gives "ka¿ka" and then "kka".
        sb.Replace("್", "¿") ' telugu/kannada

        sb.Replace("ಅ", "a")
        sb.Replace("ಆ", "A")
        sb.Replace("ಇ", "i")
        sb.Replace("ಈ", "I")
        sb.Replace("ಉ", "u")
        sb.Replace("ಊ", "U")
        sb.Replace("ಋ", "x")
        sb.Replace("ೠ", "X")
        sb.Replace("ಌ", "q")
        sb.Replace("ೡ", "Q")
        sb.Replace("ಎ", "e")
        sb.Replace("ಏ", "E")
        sb.Replace("ಐ", "ai")
        sb.Replace("ಒ", "o")
        sb.Replace("ಓ", "O")
        sb.Replace("ಔ", "au")

        ' Candrabindu gives "m'"; NuktaHandler leaves it as is because m is not one of its vowels.
        sb.Replace("ಁ", "m'")
        sb.Replace("ಂ", "M")
        sb.Replace("ಃ", "H")
        sb.Replace("ಕ", "ka")
        sb.Replace("ಖ", "kha")
        sb.Replace("ಗ", "ga")
        sb.Replace("ಘ", "gha")
        sb.Replace("ಙ", "ng'a")
        sb.Replace("ಚ", "ca")
        sb.Replace("ಛ", "cha")
        sb.Replace("ಜ", "ja")
        sb.Replace("ಝ", "jha")
        sb.Replace("ಞ", "nj'a")
        sb.Replace("ಟ", "Ta")
        sb.Replace("ಠ", "Tha")
        sb.Replace("ಡ", "Da")
        sb.Replace("ಢ", "Dha")
        sb.Replace("ಣ", "Na")
        sb.Replace("ತ", "ta")
        sb.Replace("ಥ", "tha")
        sb.Replace("ದ", "da")
        sb.Replace("ಧ", "dha")
        sb.Replace("ನ", "na")
        sb.Replace("ಪ", "pa")
        sb.Replace("ಫ", "pha")
        sb.Replace("ಬ", "ba")
        sb.Replace("ಭ", "bha")
        sb.Replace("ಮ", "ma")
        sb.Replace("ಯ", "ya")
        sb.Replace("ರ", "ra")
        sb.Replace("ಱ", "Ra")

        sb.Replace("ಲ", "la")
        sb.Replace("ವ", "va")
        sb.Replace("ಶ", "sha")
        sb.Replace("ಷ", "Sa")
        sb.Replace("ಸ", "sa")
        sb.Replace("ಹ", "ha")
        sb.Replace("ಳ", "La")
        sb.Replace("ೞ", "Za")
        sb.Replace("೦", "0")
        sb.Replace("೧", "1")
        sb.Replace("೨", "2")
        sb.Replace("೩", "3")
        sb.Replace("೪", "4")
        sb.Replace("೫", "5")
        sb.Replace("೬", "6")
        sb.Replace("೭", "7")
        sb.Replace("೮", "8")
        sb.Replace("೯", "9")
        ' The nukta becomes a bare apostrophe right after the consonant's a. NuktaHandler later
        ' moves it in front of that a.
        sb.Replace("಼", "'")
        sb.Replace("৷", ".")
        sb.Replace("॥", "..")
        ' Must stay after every consonant rule. A consonant replaced later would keep its a next
        ' to the ¿, and both would remain in the output.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return NuktaHandler(sb.ToString)
    End Function
    ''' <summary>
    ''' Same plan as Kannada, with a raw-string pass first for sequences that contain the virama.
    ''' </summary>
    Public Function Devanagari2Roman(ByVal strInput As String)

        strInput = Replace(strInput, "।", ".")
        ' Ra, virama and zero-width joiner are taken as one unit and become "r'a". This has to
        ' happen before the virama turns into ¿. Otherwise the sequence would come out as "r" with
        ' the joiner still in the text. The two variants that follow, per their own comments,
        ' cover the nukta and joiner spellings of the same unit.
        strInput = Replace(strInput, "र्‍", "r'a")
        strInput = Replace(strInput, "ऱ्", "r'a")
        strInput = Replace(strInput, "ऱ्", "r'a") ' eng nukta
        strInput = Replace(strInput, "ऱ्‍", "r'a") ' eng nukta + eng zwj
        Dim sb As New StringBuilder
        sb.Append(strInput)
        ' Virama and nukta are replaced before the vowel signs and consonants. The nukta then
        ' stands as an apostrophe after the consonant's a until NuktaHandler moves it.
        sb.Replace("्", "¿") ' devanagari
        sb.Replace("़", "'") ' eng nukta

        sb.Replace("ा", "¿A")
        sb.Replace("ि", "¿i")
        sb.Replace("ी", "¿I")
        sb.Replace("ु", "¿u")
        sb.Replace("ू", "¿U")
        sb.Replace("ृ", "¿x")
        sb.Replace("ॄ", "¿X")
        sb.Replace("ॢ", "¿q")
        sb.Replace("ॣ", "¿Q")
        ' There is no separate short-e sign rule here; this sign maps to "¿E".
        sb.Replace("े", "¿E")
        sb.Replace("ै", "¿ai")
        sb.Replace("ॉ", "¿ao")
        sb.Replace("ो", "¿O")
        sb.Replace("ौ", "¿au")


        sb.Replace("ं", "M")
        sb.Replace("ः", "H")
        sb.Replace("ँ", "m'")
        sb.Replace("अ", "a")
        sb.Replace("आ", "A")
        sb.Replace("इ", "i")
        sb.Replace("ई", "I")
        sb.Replace("उ", "u")
        sb.Replace("ऊ", "U")
        sb.Replace("ऋ", "x")
        sb.Replace("ॠ", "X")
        sb.Replace("ऌ", "q")
        sb.Replace("ॡ", "Q")
        sb.Replace("ए", "E")
        sb.Replace("ऐ", "ai")
        sb.Replace("ऑ", "ao")
        sb.Replace("ओ", "O")
        sb.Replace("औ", "au")
        sb.Replace("क", "ka")
        sb.Replace("ख", "kha")

        sb.Replace("क़", "k'a")
        sb.Replace("ख़", "kh'a")

        sb.Replace("ग", "ga")
        sb.Replace("ग़", "g'a")
        sb.Replace("घ", "gha")
        sb.Replace("ङ", "ng'a")
        sb.Replace("च", "ca")
        sb.Replace("छ", "cha")
        sb.Replace("ज", "ja")
        sb.Replace("ज़", "j'a")
        sb.Replace("ज़", "j'a") ' hindi nukta
        sb.Replace("ढ़", "Dh'a") ' hindi nukta
        sb.Replace("य़", "Ya") ' hindi nukta
        sb.Replace("झ", "jha")
        sb.Replace("ञ", "nj'a")
        sb.Replace("ट", "Ta")
        sb.Replace("ठ", "Tha")
        sb.Replace("ड", "Da")
        sb.Replace("ड़", "D'a")
        sb.Replace("ढ", "Dha")
        sb.Replace("ण", "Na")
        sb.Replace("त", "ta")
        sb.Replace("थ", "tha")
        sb.Replace("द", "da")

        sb.Replace("ध", "dha")
        sb.Replace("न", "na")
        sb.Replace("ऩ", "n'a")
        sb.Replace("प", "pa")
        sb.Replace("फ", "pha")
        sb.Replace("फ़", "ph'a")
        sb.Replace("ब", "ba")
        sb.Replace("भ", "bha")
        sb.Replace("म", "ma")
        sb.Replace("य", "ya")
        sb.Replace("र", "ra")
        sb.Replace("ल", "la")
        sb.Replace("व", "va")
        sb.Replace("श", "sha")
        sb.Replace("ष", "Sa")
        sb.Replace("स", "sa")
        sb.Replace("ह", "ha")
        sb.Replace("ळ", "La")

        sb.Replace("ऱ", "Ra")
        sb.Replace("ऴ", "Za")
        sb.Replace("ऽ", "ऽ")

        sb.Replace("।", ".")
        sb.Replace("॥", "..")

        sb.Replace("०", "0")
        sb.Replace("१", "1")
        sb.Replace("२", "2")
        sb.Replace("३", "3")
        sb.Replace("४", "4")
        sb.Replace("५", "5")
        sb.Replace("६", "6")
        sb.Replace("७", "7")
        sb.Replace("८", "8")
        sb.Replace("९", "9")
        ' Must stay after every consonant rule, for the same reason as in the other converters.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")

        ' Devanagari output also goes through NuktaHandler.
        Return NuktaHandler(sb.ToString)
    End Function
    Public Function Malayalam2Roman(ByVal strInput As String)
        ' ൌ is rewritten to ൗ on the raw string; both forms end up as "¿au" in the sign list.
        strInput = strInput.Replace("ൌ", "ൗ")
        strInput = strInput.Replace("ൊ", "ൊ")


        strInput = strInput.Replace("ോ", "ോ")
        strInput = strInput.Replace("ൌ", "ൗ")
        strInput = Replace(strInput, "ര്‍", "r'")
        strInput = Replace(strInput, "ന്‍", "n'")
        strInput = Replace(strInput, "ള്‍", "L'")
        strInput = Replace(strInput, "ല്‍", "l'")
        strInput = Replace(strInput, "ണ്‍", "N'")
        strInput = Replace(strInput, "ക്‍", "k'")
        strInput = Replace(strInput, "മ്‍", "m'")
        strInput = Replace(strInput, "യ്‍", "j'")
        strInput = Replace(strInput, "ഴ്‍", "Z'")

        ' Single-character chillus get the same Roman forms as the joined spellings above, so both
        ' spellings give identical output.
        strInput = Replace(strInput, "ൺ", "N'")
        strInput = Replace(strInput, "ൻ", "n'")
        strInput = Replace(strInput, "ർ", "r'")
        strInput = Replace(strInput, "ൽ", "l'")
        strInput = Replace(strInput, "ൾ", "L'")
        strInput = Replace(strInput, "ൿ", "k'")
        strInput = Replace(strInput, "ൔ", "m'")
        strInput = Replace(strInput, "ൕ", "j'")
        strInput = Replace(strInput, "ൖ", "Z'")

        ' Malayalam output is not passed through NuktaHandler.
        Dim sb As New StringBuilder
        sb.Append(strInput)
        sb.Replace("്", "¿")
        sb.Replace("ാ", "¿A")
        sb.Replace("ി", "¿i")
        sb.Replace("ീ", "¿I")
        sb.Replace("ു", "¿u")
        sb.Replace("ൂ", "¿U")
        sb.Replace("ൃ", "¿x")
        sb.Replace("ൄ", "¿X")
        sb.Replace("ൢ", "¿q")
        sb.Replace("ൣ", "¿Q")
        sb.Replace("െ", "¿e")
        sb.Replace("േ", "¿E")
        sb.Replace("ൈ", "¿ai")
        sb.Replace("ൊ", "¿o")
        sb.Replace("ോ", "¿O")
        sb.Replace("ൗ", "¿au")
        sb.Replace("ൌ", "¿au")

        sb.Replace("ം", "M")
        sb.Replace("ഃ", "H")
        sb.Replace("അ", "a")
        sb.Replace("ആ", "A")
        sb.Replace("ഇ", "i")
        sb.Replace("ഈ", "I")
        sb.Replace("ഉ", "u")
        sb.Replace("ഊ", "U")
        sb.Replace("ഋ", "x")
        sb.Replace("ൠ", "X")
        sb.Replace("ഌ", "q")
        sb.Replace("ൡ", "Q")
        sb.Replace("എ", "e")
        sb.Replace("ഏ", "E")
        sb.Replace("ഐ", "ai")
        sb.Replace("ഒ", "o")
        sb.Replace("ഓ", "O")
        sb.Replace("ഔ", "au")
        sb.Replace("ക", "ka")
        sb.Replace("ഖ", "kha")
        sb.Replace("ഗ", "ga")
        sb.Replace("ഘ", "gha")
        sb.Replace("ങ", "ng'a")
        sb.Replace("ച", "ca")
        sb.Replace("ഛ", "cha")
        sb.Replace("ജ", "ja")
        sb.Replace("ഝ", "jha")
        sb.Replace("ഞ", "nj'a")
        sb.Replace("ട", "Ta")
        sb.Replace("ഠ", "Tha")
        sb.Replace("ഡ", "Da")
        sb.Replace("ഢ", "Dha")
        sb.Replace("ണ", "Na")
        sb.Replace("ത", "ta")
        sb.Replace("ഥ", "tha")
        sb.Replace("ദ", "da")
        sb.Replace("ധ", "dha")
        sb.Replace("ന", "na")
        sb.Replace("പ", "pa")
        sb.Replace("ഫ", "pha")
        sb.Replace("ബ", "ba")
        sb.Replace("ഭ", "bha")
        sb.Replace("മ", "ma")
        sb.Replace("യ", "ya")
        sb.Replace("ര", "ra")
        sb.Replace("ല", "la")
        sb.Replace("ള", "La")
        sb.Replace("വ", "va")
        sb.Replace("ശ", "sha")
        sb.Replace("ഷ", "Sa")
        sb.Replace("സ", "sa")
        sb.Replace("ഹ", "ha")
        sb.Replace("ഴ", "Za")
        sb.Replace("റ", "Ra")

        sb.Replace("൦", "0")
        sb.Replace("൧", "1")
        sb.Replace("൨", "2")
        sb.Replace("൩", "3")
        sb.Replace("൪", "4")
        sb.Replace("൫", "5")
        sb.Replace("൬", "6")
        sb.Replace("൭", "7")
        sb.Replace("൮", "8")
        sb.Replace("൯", "9")
        sb.Replace("ന്‍", "n'")
        sb.Replace("a¿", "")
        sb.Replace("৷", ".")
        sb.Replace("॥", "..")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Addak is expanded into doubled consonants first. For example, ਪੱਕਾ becomes ਪਕ੍ਕਾ and then
    ''' "pa" "ka¿" "ka¿A", which gives "pakkA". Trim removes the space that SourceGurmukhiHandler
    ''' adds, along with any leading or trailing whitespace in the input.
    ''' </summary>
    Public Function Punjabi2Roman(ByVal strInput As String)
        strInput = SourceGurmukhiHandler(strInput).ToString.Trim
        Dim sb As New StringBuilder
        sb.Append(strInput)
        sb.Replace("੍", "¿") ' gurmukh
        ' The nukta stays as an apostrophe after the inherent a, because this converter does not
        ' call NuktaHandler.
        sb.Replace("਼", "'") '  nukta

        sb.Replace("ਾ", "¿A")
        sb.Replace("ਿ", "¿i")
        sb.Replace("ੀ", "¿I")
        sb.Replace("ੁ", "¿u")
        sb.Replace("ੂ", "¿U")
        sb.Replace("ੇ", "¿E")
        sb.Replace("ੈ", "¿ai")
        sb.Replace("ੋ", "¿O")
        sb.Replace("ੌ", "¿au")
        ' An addak that was not followed by a consonant listed in SourceGurmukhiHandler reaches
        ' this point. It becomes a bare ¿, which the "a¿" pass joins to the previous consonant, so
        ' ਕੱ gives "k".
        sb.Replace("ੱ", "¿") ' pAEr
        sb.Replace("ਂ", "M")
        ' Tippi gives "m'", the same form that candrabindu gets in the other scripts.
        sb.Replace("ੰ", "m'")

        sb.Replace("ਅ", "a")
        sb.Replace("ਆ", "A")
        sb.Replace("ਇ", "i")
        sb.Replace("ਈ", "I")
        sb.Replace("ਉ", "u")
        sb.Replace("ਊ", "U")
        sb.Replace("ਏ", "E")
        sb.Replace("ਐ", "ai")
        sb.Replace("ਓ", "O")
        sb.Replace("ਔ", "au")

        sb.Replace("ਕ", "ka")
        sb.Replace("ਖ", "kha")

        sb.Replace("ਖ਼", "Kh'a")
        sb.Replace("ਗ", "ga")
        sb.Replace("ਗ਼", "g'a")
        sb.Replace("ਘ", "gha")
        sb.Replace("ਙ", "ng'a")
        sb.Replace("ਚ", "ca")
        sb.Replace("ਛ", "cha")
        sb.Replace("ਜ", "ja")
        sb.Replace("ਜ਼", "j'a")
        sb.Replace("ਝ", "jha")
        sb.Replace("ਞ", "nj'a")
        sb.Replace("ਟ", "Ta")
        sb.Replace("ਠ", "Tha")
        sb.Replace("ਡ", "Da")
        sb.Replace("ਢ", "Dha")
        sb.Replace("ਣ", "Na")
        sb.Replace("ਤ", "ta")
        sb.Replace("ਥ", "tha")
        sb.Replace("ਦ", "da")
        sb.Replace("ਧ", "dha")
        sb.Replace("ਨ", "na")
        sb.Replace("ਪ", "pa")
        sb.Replace("ਫ", "pha")
        sb.Replace("ਫ਼", "ph'a")
        sb.Replace("ਬ", "ba")
        sb.Replace("ਭ", "bha")
        sb.Replace("ਮ", "ma")
        sb.Replace("ਯ", "ya")
        sb.Replace("ਰ", "ra")
        sb.Replace("ਲ", "la")
        sb.Replace("ਵ", "va")
        sb.Replace("ਸ਼", "sha")
        sb.Replace("ਸ", "sa")
        sb.Replace("ਹ", "ha")

        sb.Replace("ੜ", "Ra")
        sb.Replace("ਲ਼", "La")


        sb.Replace("।", ".")
        sb.Replace("॥", "..")
        sb.Replace("੦", "0")
        sb.Replace("੧", "1")
        sb.Replace("੨", "2")
        sb.Replace("੩", "3")
        sb.Replace("੪", "4")
        sb.Replace("੫", "5")
        sb.Replace("੬", "6")
        sb.Replace("੭", "7")
        sb.Replace("੮", "8")
        sb.Replace("੯", "9")
        sb.Replace("৷", ".")
        sb.Replace("॥", "..")
        ' Must stay after every consonant rule so that the virama markers from
        ' SourceGurmukhiHandler can join the consonants.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Puts one space before the text; Punjabi2Roman trims it. Each rule turns addak plus consonant
    ''' into that consonant, virama, consonant, so gemination reaches the main table as an ordinary
    ''' conjunct. StringBuilder.Replace changes the builder in place and returns it, so each
    ''' reassignment keeps the same builder.
    ''' </summary>
    Private Function SourceGurmukhiHandler(ByVal strSource As String)
        Dim sb As New StringBuilder()
        sb.Append(" " + strSource)
        'meaningful letters
        ' Consonants written with the nukta come first, so their base letter does not match alone.
        sb = sb.Replace("ੱਖ਼", "ਖ਼੍ਖ਼")
        sb = sb.Replace("ੱਗ਼", "ਗ਼੍ਗ਼")
        sb = sb.Replace("ੱਜ਼", "ਜ਼੍ਜ਼")
        sb = sb.Replace("ੱੜ", "ੜ੍ੜ")
        sb = sb.Replace("ੱਫ਼", "ਫ਼੍ਫ਼")
        sb = sb.Replace("ੱਕ", "ਕ੍ਕ")
        sb = sb.Replace("ੱਖ", "ਖ੍ਖ")
        sb = sb.Replace("ੱਗ", "ਗ੍ਗ")
        sb = sb.Replace("ੱਘ", "ਘ੍ਘ")
        sb = sb.Replace("ੱਙ", "ਙ੍ਙ")
        sb = sb.Replace("ੱਚ", "ਚ੍ਚ")
        sb = sb.Replace("ੱਛ", "ਛ੍ਛ")
        sb = sb.Replace("ੱਜ", "ਜ੍ਜ")
        sb = sb.Replace("ੱਝ", "ਝ੍ਝ")
        sb = sb.Replace("ੱਞ", "ਞ੍ਞ")
        sb = sb.Replace("ੱਟ", "ਟ੍ਟ")
        sb = sb.Replace("ੱਠ", "ਠ੍ਠ")
        sb = sb.Replace("ੱਡ", "ਡ੍ਡ")
        sb = sb.Replace("ੱਢ", "ਢ੍ਢ")
        sb = sb.Replace("ੱਣ", "ਣ੍ਣ")
        sb = sb.Replace("ੱਤ", "ਤ੍ਤ")
        sb = sb.Replace("ੱਥ", "ਥ੍ਥ")
        sb = sb.Replace("ੱਦ", "ਦ੍ਦ")
        sb = sb.Replace("ੱਧ", "ਧ੍ਧ")
        sb = sb.Replace("ੱਨ", "ਨ੍ਨ")
        sb = sb.Replace("ੱਪ", "ਪ੍ਪ")
        sb = sb.Replace("ੱਫ", "ਫ੍ਫ")
        sb = sb.Replace("ੱਬ", "ਬ੍ਬ")
        sb = sb.Replace("ੱਭ", "ਭ੍ਭ")
        sb = sb.Replace("ੱਮ", "ਮ੍ਮ")
        sb = sb.Replace("ੱਯ", "ਯ੍ਯ")
        sb = sb.Replace("ੱਰ", "ਰ੍ਰ")
        sb = sb.Replace("ੱਲ਼", "ਲ਼੍ਲ਼")
        sb = sb.Replace("ੱਲ", "ਲ੍ਲ")
        sb = sb.Replace("ੱਵ", "ਵ੍ਵ")
        sb = sb.Replace("ੱਸ਼", "ਸ਼੍ਸ਼")
        sb = sb.Replace("ੱਸ", "ਸ੍ਸ")
        sb = sb.Replace("ੱਹ", "ਹ੍ਹ")
        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Same plan; the Tamil table has no nukta rule and is not passed through NuktaHandler.
    ''' </summary>
    Public Function Tamil2Roman(ByVal strInput As String)
        '' Tamil Script Binary Encoding For Tamil2Roman Mapping 
        Dim sb As New StringBuilder
        sb.Append(strInput)
        ' Virama first, so a pulli consonant such as க் gives "ka¿" and then "k".
        sb.Replace("்", "¿") ' Virama
        sb.Replace("ா", "¿A") ' VowelSignAA 
        sb.Replace("ி", "¿i") ' VowelSignI 
        sb.Replace("ீ", "¿I") ' VowelSignII 
        sb.Replace("ு", "¿u") ' VowelSignU 
        sb.Replace("ூ", "¿U") ' VowelSignUU 
        sb.Replace("ெ", "¿e") ' VowelSignEE 
        sb.Replace("ே", "¿E") ' VowelSignEEE 
        sb.Replace("ை", "¿ai") ' VowelSignAI 
        sb.Replace("ொ", "¿o") ' VowelSignOO 
        sb.Replace("ோ", "¿O") ' VowelSignOOO 
        sb.Replace("ௌ", "¿au") ' VowelSignAU 
        sb.Replace("¿eௗ", "¿au") ' AUSignAUV 
        sb.Replace("ஂ", "M") ' Anusvara 
        sb.Replace("ஃ", "H") ' Visarga 
        sb.Replace("அ", "a") ' LetterA 
        sb.Replace("ஆ", "A") ' LetterAA 
        sb.Replace("இ", "i") ' LetterI 
        sb.Replace("ஈ", "I") ' LetterII 
        sb.Replace("உ", "u") ' LetterU 
        sb.Replace("ஊ", "U") ' LetterUU 
        sb.Replace("எ", "e") ' LetterEE 
        sb.Replace("ஏ", "E") ' LetterEEE 
        sb.Replace("ஐ", "ai") ' LetterAI 
        sb.Replace("ஒ", "o") ' LetterOO 
        sb.Replace("ஓ", "O") ' LetterOOO 
        sb.Replace("ஔ", "au") ' LetterAU 
        sb.Replace("க", "ka") ' LetterKA 
        sb.Replace("ங", "ng'a") ' LetterNGA 
        sb.Replace("ச", "ca") ' LetterCA 
        sb.Replace("ஜ", "ja") ' LetterJA 
        sb.Replace("ஞ", "nj'a") ' LetterNJA 
        sb.Replace("ட", "Ta") ' LetterTTA 
        sb.Replace("ண", "Na") ' LetterNNA 
        sb.Replace("த", "ta") ' LetterTA 
        sb.Replace("ந", "na") ' LetterNA 
        sb.Replace("ன", "n'a") ' LetterNNNA 
        sb.Replace("ப", "pa") ' LetterPA 
        sb.Replace("ம", "ma") ' LetterMA 
        sb.Replace("ய", "ya") ' LetterYA 
        sb.Replace("ர", "ra") ' LetterRA 
        sb.Replace("ல", "la") ' LetterLA 
        sb.Replace("வ", "va") ' LetterVA 
        sb.Replace("ழ", "Za") ' LetterZHA 
        sb.Replace("ற", "Ra") ' LetterRRA 
        sb.Replace("ள", "La") ' LetterLLA 
        sb.Replace("ஷ", "sha") ' LetterSHA 
        sb.Replace("ஸ", "sa") ' LetterSA 
        sb.Replace("ஹ", "ha") ' LetterHA 
        sb.Replace("௦", "0") ' Digit0 
        sb.Replace("௧", "1") ' DigitOne 
        sb.Replace("௨", "2") ' DigitTwo 
        sb.Replace("௩", "3") ' DigitThree 
        sb.Replace("௪", "4") ' DigitFour 
        sb.Replace("௫", "5") ' DigitFive 
        sb.Replace("௬", "6") ' DigitSix 
        sb.Replace("௭", "7") ' DigitSeven 
        sb.Replace("௮", "8") ' DigitEight 
        sb.Replace("௯", "9") ' DigitNine 
        ' Tamil numerals for ten, hundred and thousand become whole digit strings, so ௰ gives
        ' "10".
        sb.Replace("௰", "10") ' NumberTen 
        sb.Replace("௱", "100") ' NumberOneHundred 
        sb.Replace("௲", "1000") ' NumberOneThousand 

        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        sb.Replace("a¿", "")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Same plan as Kannada; the output is not passed through NuktaHandler.
    ''' </summary>
    Public Function Telugu2Roman(ByVal strInput As String)
        ' '' Telugu Script Binary Encoding For Telugu2Roman Mapping 
        Dim sb As New StringBuilder
        sb.Append(strInput)
        sb.Replace("్", "¿") ' Telugu/Kannada

        sb.Replace("ా", "¿A") ' VowelSignAA 
        sb.Replace("ి", "¿i") ' VowelSignI 
        sb.Replace("ీ", "¿I") ' VowelSignII 
        sb.Replace("ు", "¿u") ' VowelSignU 
        sb.Replace("ూ", "¿U") ' VowelSignUU 
        sb.Replace("ృ", "¿x") ' VowelSignVocalicR 
        sb.Replace("ౄ", "¿X") ' VowelSignVocalicRR 
        sb.Replace("ౢ", "¿q") ' VowelSignVocalicL 
        sb.Replace("ౣ", "¿Q") ' VowelSignVocalicLL 
        sb.Replace("ె", "¿e") ' VowelSignEE 
        sb.Replace("ే", "¿E") ' VowelSignEEE 
        sb.Replace("ై", "¿ai") ' VowelSignAI 
        sb.Replace("ొ", "¿o") ' VowelSignOO 
        sb.Replace("ో", "¿O") ' VowelSignOOO 
        ' The AU sign maps to a plain "u" without the marker, so the inherent a stays and కౌ gives
        ' "kau".
        sb.Replace("ౌ", "u") ' VowelSignAU 
        sb.Replace("ం", "M") ' Anusvara 
        sb.Replace("ః", "H") ' Visarga 
        sb.Replace("ఁ", "m'") ' Candrabindu 
        sb.Replace("అ", "a") ' LetterA 
        sb.Replace("ఆ", "A") ' LetterAA 
        sb.Replace("ఇ", "i") ' LetterI 
        sb.Replace("ఈ", "I") ' LetterII 
        sb.Replace("ఉ", "u") ' LetterU 
        sb.Replace("ఊ", "U") ' LetterUU 
        sb.Replace("ఋ", "x") ' LetterVocalicR 
        sb.Replace("ౠ", "X") ' LetterVocalicRR 
        sb.Replace("ఌ", "q") ' LetterVocalicL 
        sb.Replace("ౡ", "Q") ' LetterVocalicLL 
        sb.Replace("ఎ", "e") ' LetterEE 
        sb.Replace("ఏ", "E") ' LetterEEE 
        sb.Replace("ఐ", "ai") ' LetterAI 
        sb.Replace("ఒ", "o") ' LetterOO 
        sb.Replace("ఓ", "O") ' LetterOOO 
        sb.Replace("ఔ", "au") ' LetterAU 
        sb.Replace("క", "ka") ' LetterKA 
        sb.Replace("ఖ", "kha") ' LetterKHA 
        sb.Replace("గ", "ga") ' LetterGA 
        sb.Replace("ఘ", "gha") ' LetterGHA 
        sb.Replace("ఙ", "ng'a") ' LetterNGA 
        sb.Replace("చ", "ca") ' LetterCA 
        sb.Replace("ఛ", "cha") ' LetterCHA 
        sb.Replace("జ", "ja") ' LetterJA 
        sb.Replace("ఝ", "jha") ' LetterJHA 
        sb.Replace("ఞ", "nj'a") ' LetterNJA 
        sb.Replace("ట", "Ta") ' LetterTTA 
        sb.Replace("ఠ", "Tha") ' LetterTTHA 
        sb.Replace("డ", "Da") ' LetterDDA 
        sb.Replace("ఢ", "Dha") ' LetterDDHA 
        sb.Replace("ణ", "Na") ' LetterNNA 
        sb.Replace("త", "ta") ' LetterTA 
        sb.Replace("థ", "tha") ' LetterTHA 
        sb.Replace("ద", "da") ' LetterDA 
        sb.Replace("ధ", "dha") ' LetterDHA 
        sb.Replace("న", "na") ' LetterNA 
        sb.Replace("ప", "pa") ' LetterPA 
        sb.Replace("ఫ", "pha") ' LetterPHA 
        sb.Replace("బ", "ba") ' LetterBA 
        sb.Replace("భ", "bha") ' LetterBHA 
        sb.Replace("మ", "ma") ' LetterMA 
        sb.Replace("య", "ya") ' LetterYA 
        sb.Replace("ర", "ra") ' LetterRA 
        sb.Replace("ల", "la") ' LetterLA 
        sb.Replace("వ", "va") ' LetterVA 
        sb.Replace("శ", "sha") ' LetterSHA 
        sb.Replace("ష", "Sa") ' LetterSSA 
        sb.Replace("స", "sa") ' LetterSA 
        sb.Replace("హ", "ha") ' LetterHA 
        sb.Replace("ళ", "La") ' LetterLLA 
        sb.Replace("ఴ", "Za") ' LetterZHA 
        sb.Replace("ఱ", "Ra") ' LetterRRA 
        sb.Replace("౦", "0") ' Digit0 
        sb.Replace("౧", "1") ' Digit1 
        sb.Replace("౨", "2") ' Digit2 
        sb.Replace("౩", "3") ' Digit3 
        sb.Replace("౪", "4") ' Digit4 
        sb.Replace("౫", "5") ' Digit5 
        sb.Replace("౬", "6") ' Digit6 
        sb.Replace("౭", "7") ' Digit7 
        sb.Replace("౮", "8") ' Digit8 
        sb.Replace("౯", "9") ' Digit9 
        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        sb.Replace("a¿", "")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same plan; output is not passed through NuktaHandler.
    ''' </summary>
    Public Function Gujarati2Roman(ByVal strInput As String)
        ' '' Gujarati Script Binary Encoding For Gujarati2Roman Mapping 
        Dim sb As New StringBuilder
        sb.Append(strInput)
        sb.Replace("્", "¿") ' Virama
        ' The nukta stays as an apostrophe after the inherent a, so જ઼ gives "ja'".
        sb.Replace("઼", "'") ' NukatPost 
        sb.Replace("ઁ", "m'") ' Candrabindu 
        sb.Replace("ા", "¿A") ' VowelSignAA 
        sb.Replace("િ", "¿i") ' VowelSignI 
        sb.Replace("ી", "¿I") ' VowelSignII 
        sb.Replace("ુ", "¿u") ' VowelSignU 
        sb.Replace("ૂ", "¿U") ' VowelSignUU 
        sb.Replace("ૃ", "¿x") ' VowelSignVocalicR 
        sb.Replace("ૄ", "¿X") ' VowelSignVocalicRR 
        sb.Replace("ે", "¿E") ' VowelSignEEE 
        sb.Replace("ૈ", "¿ai") ' VowelSignAI 
        sb.Replace("ો", "¿O") ' VowelSignOOO 
        sb.Replace("ૌ", "¿au") ' VowelSignAU 
        ' The AAE and AO signs map to "¿ae" and "¿ao", the same two-letter vowels that
        ' NuktaHandler orders ahead of "e'" and "o'".
        sb.Replace("ૅ", "¿ae") ' VowelSignAAE 
        sb.Replace("ૉ", "¿ao") ' VowelSignAO 
        sb.Replace("ં", "M") ' Anusvara 
        sb.Replace("ઃ", "H") ' Visarga 
        sb.Replace("અ", "a") ' LetterA 
        sb.Replace("આ", "A") ' LetterAA 
        sb.Replace("ઇ", "i") ' LetterI 
        sb.Replace("ઈ", "I") ' LetterII 
        sb.Replace("ઉ", "u") ' LetterU 
        sb.Replace("ઊ", "U") ' LetterUU 
        sb.Replace("ઋ", "x") ' LetterVocalicR 
        sb.Replace("ૠ", "X") ' LetterVocalicRR 
        sb.Replace("એ", "E") ' LetterEE 
        sb.Replace("ઐ", "ai") ' LetterAI 
        sb.Replace("ઍ", "ae") ' LetterAAE 
        sb.Replace("ઓ", "O") ' LetterOOO 
        sb.Replace("ઔ", "au") ' LetterAU 
        sb.Replace("ઑ", "ao") ' LetterCANDRAO 
        sb.Replace("અં", "M") ' LetterAMSIGN 
        sb.Replace("અઃ", "H") ' LetterAHSIGN 
        sb.Replace("ક", "ka") ' LetterKA 
        sb.Replace("ખ", "kha") ' LetterKHA 
        sb.Replace("ગ", "ga") ' LetterGA 
        sb.Replace("ઘ", "gha") ' LetterGHA 
        sb.Replace("ઙ", "ng'a") ' LetterNGA 
        sb.Replace("ચ", "ca") ' LetterCA 
        sb.Replace("છ", "cha") ' LetterCHA 
        sb.Replace("જ", "ja") ' LetterJA 
        sb.Replace("ઝ", "jha") ' LetterJHA 
        sb.Replace("ઞ", "nj'a") ' LetterNJA 
        sb.Replace("ટ", "Ta") ' LetterTTA 
        sb.Replace("ઠ", "Tha") ' LetterTTHA 
        sb.Replace("ડ", "Da") ' LetterDDA 
        sb.Replace("ઢ", "Dha") ' LetterDDHA 
        sb.Replace("ણ", "Na") ' LetterNNA 
        sb.Replace("ત", "ta") ' LetterTA 
        sb.Replace("થ", "tha") ' LetterTHA 
        sb.Replace("દ", "da") ' LetterDA 
        sb.Replace("ધ", "dha") ' LetterDHA 
        sb.Replace("ન", "na") ' LetterNA 
        sb.Replace("પ", "pa") ' LetterPA 
        sb.Replace("ફ", "pha") ' LetterPHA 
        sb.Replace("બ", "ba") ' LetterBA 
        sb.Replace("ભ", "bha") ' LetterBHA 
        sb.Replace("મ", "ma") ' LetterMA 
        sb.Replace("ય", "ya") ' LetterYA 
        sb.Replace("ર", "ra") ' LetterRA 
        sb.Replace("લ", "la") ' LetterLA 
        sb.Replace("વ", "va") ' LetterVA 
        sb.Replace("શ", "sha") ' LetterSHA 
        sb.Replace("ષ", "Sa") ' LetterSSA 
        sb.Replace("સ", "sa") ' LetterSA 
        sb.Replace("હ", "ha") ' LetterHA 
        sb.Replace("ળ", "La") ' LetterLLA 
        sb.Replace("૦", "0") ' Digit0 
        sb.Replace("૧", "1") ' Digit1 
        sb.Replace("૨", "2") ' Digit2 
        sb.Replace("૩", "3") ' Digit3 
        sb.Replace("૪", "4") ' Digit4 
        sb.Replace("૫", "5") ' Digit5 
        sb.Replace("૬", "6") ' Digit6 
        sb.Replace("૭", "7") ' Digit7 
        sb.Replace("૮", "8") ' Digit8 
        sb.Replace("૯", "9") ' Digit9 
        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        ' Must stay after every consonant rule.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return sb.ToString

    End Function


    ''' <summary>
    ''' Assamese uses the Bengali block, with its own letters ৰ for "ra" and ৱ for "wa". Its output
    ''' goes through NuktaHandler.
    ''' </summary>
    Public Function Assamese2Roman(ByVal strInput As String)
        'Words with Fada Unicode are not convertable by Semi10.92,Semi10.91
        ''  script Binary Encoding For Assamese2Roman Mapping 
        Dim sb As New StringBuilder
        ' Khanda ta becomes a plain "t" on the raw string. It has no inherent vowel, so it needs
        ' no marker.
        strInput = strInput.Replace("ৎ", "t")
        sb.Append(strInput)
        sb.Replace("়", "'") ' EngNukt 
        sb.Replace("ং", "M") ' Bengali Anuswara 
        sb.Replace("ঃ", "H") ' BengaliVisarga 
        sb.Replace("া", "¿A") ' BengaliAA 
        sb.Replace("ি", "¿i") ' BengaliI 
        sb.Replace("ী", "¿I") ' BengaliII 
        sb.Replace("ৃ", "¿x") ' BengaliVocalic R 
        sb.Replace("ৄ", "¿X") ' BengaliVocalic RR 
        sb.Replace("ৢ", "¿q") ' BengaliVocalic L 
        sb.Replace("ৣ", "¿Q") ' BengaliVocalic LL 
        sb.Replace("়", "'") ' Engnukta 
        sb.Replace("ে", "¿E") ' BengaliEE 
        sb.Replace("ু", "¿u") ' BengaliU 
        sb.Replace("ূ", "¿U") ' BengaliUU 
        sb.Replace("ৈ", "¿ai") ' BengaliAI 
        sb.Replace("ো", "¿O") ' BengaliOO 
        sb.Replace("ৌ", "¿au") ' BengaliAU 
        sb.Replace("ঁ", "m'") ' Bengali Chandrabindu 
        sb.Replace("্", "¿") ' BengaliVirama 
        sb.Replace("অ", "a") ' BengaliA 
        sb.Replace("আ", "A") ' BengaliAA 
        sb.Replace("ই", "i") ' BengaliI 
        sb.Replace("ঈ", "I") ' BengaliII 
        sb.Replace("উ", "u") ' BengaliU 
        sb.Replace("ঊ", "U") ' BengaliUU 
        sb.Replace("ঋ", "x") ' BengaliVocalic R 
        sb.Replace("ৠ", "X") ' BengaliVocalic RR
        sb.Replace("ঌ", "q") ' BengaliVocalic L 
        sb.Replace("ৡ", "Q") ' BengaliVocalic LL 
        sb.Replace("ঌ", "q") ' BengaliVocalic LL
        sb.Replace("এ", "E") ' BengaliEE 
        sb.Replace("ঐ", "ai") ' BengaliAI 
        sb.Replace("ও", "O") ' BengaliOO 
        sb.Replace("ঔ", "au") ' BengaliAU 
        sb.Replace("ক", "ka") ' BengaliKA 
        sb.Replace("খ", "kha") ' BengaliKHA 
        sb.Replace("গ", "ga") ' BengaliGA 
        sb.Replace("ঘ", "gha") ' BengaliGHA 
        sb.Replace("ঙ", "ng'a") ' BengaliNGA 
        sb.Replace("চ", "ca") ' BengaliCA 
        sb.Replace("ছ", "cha") ' BengaliCHA 
        sb.Replace("জ", "ja") ' BengaliJA 
        sb.Replace("ঝ", "jha") ' BengaliJHA 
        sb.Replace("ঞ", "nj'a") ' BengaliNJA 
        sb.Replace("ট", "Ta") ' BengaliTTA 
        sb.Replace("ঠ", "Tha") ' BengaliTTHA 
        sb.Replace("ড", "Da") ' BengaliDDA 
        sb.Replace("ড়", "D'a") ' BengaliDDDHA 
        sb.Replace("ঢ", "Dha") ' BengaliDDHA 
        sb.Replace("ঢ়", "Dh'a") ' BengaliRHA 
        sb.Replace("ণ", "Na") ' BengaliNNA 
        sb.Replace("ত", "ta") ' BengaliTA 
        sb.Replace("থ", "tha") ' BengaliTHA 
        sb.Replace("দ", "da") ' BengaliDA 
        sb.Replace("ধ", "dha") ' BengaliDHA 
        sb.Replace("ন", "na") ' BengaliNA 
        sb.Replace("প", "pa") ' BengaliPA 
        sb.Replace("ফ", "pha") ' BengaliPHA 
        sb.Replace("ব", "ba") ' BengaliBA 
        sb.Replace("ভ", "bha") ' BengaliBHA 
        sb.Replace("ম", "ma") ' BengaliMA 
        sb.Replace("য", "ya") ' BengaliYA 
        sb.Replace("য়", "Ya") ' BengaliLightYYA 
        ' Assamese ra maps to the same "ra" as Bengali র, so both scripts give one spelling.
        sb.Replace("ৰ", "ra") ' BengaliWARRA 
        sb.Replace("ল", "la") ' BengaliLA 
        sb.Replace("শ", "sha") ' BengaliSHA 
        sb.Replace("ষ", "Sa") ' BengaliSSA 
        sb.Replace("স", "sa") ' BengaliSA 
        sb.Replace("হ", "ha") ' BengaliHA 
        sb.Replace("ৱ", "wa") ' BengaliBA 
        sb.Replace("১", "1") ' Digit1 
        sb.Replace("২", "2") ' Digit2 
        sb.Replace("৩", "3") ' Digit3 
        sb.Replace("৪", "4") ' Digit4 
        sb.Replace("৫", "5") ' Digit5 
        sb.Replace("৬", "6") ' Digit6 
        sb.Replace("৭", "7") ' Digit7 
        sb.Replace("৮", "8") ' Digit8 
        sb.Replace("৯", "9") ' Digit9 
        sb.Replace("০", "0") ' Digit0 
        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        ' Om gives "@M"; it is one of the few outputs that contain a character outside the letter
        ' scheme.
        sb.Replace("ॐ", "@M")
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        ' The nukta apostrophe written after the inherent a is moved in front of it here.
        Return NuktaHandler(sb.ToString)

    End Function
    ''' <summary>
    ''' Same Bengali block as Assamese, but the output is not passed through NuktaHandler. A nukta
    ''' therefore stays after the inherent a, so য় written with a separate nukta gives "ya'".
    ''' </summary>
    Public Function Bengali2Roman(ByVal strInput As String)

        'Words with Fada Unicode are not convertable by Semi10.92,Semi10.91
        ''Bengali Script Binary Encoding For Bengali2Roman Mapping 
        strInput = strInput.Replace("ৎ", "t")
        Dim sb As New StringBuilder
        sb.Append(strInput)
        sb.Replace("়", "'") ' EngNukt 
        sb.Replace("া", "¿A") ' BengaliAA 
        sb.Replace("ি", "¿i") ' BengaliI 
        sb.Replace("ী", "¿I") ' BengaliII 
        sb.Replace("ু", "¿u") ' BengaliU 
        sb.Replace("ূ", "¿U") ' BengaliUU 
        sb.Replace("ৃ", "¿x") ' BengaliVocalic R 
        sb.Replace("ৠ", "X") ' BengaliVocalic RR 
        sb.Replace("ঌ", "q") ' BengaliVocalic L 
        sb.Replace("ৡ", "Q") ' BengaliVocalic LL 
        sb.Replace("়", "'¿a") ' Engnukta 
        sb.Replace("ে", "¿E") ' BengaliEE 
        sb.Replace("ৈ", "¿ai") ' BengaliAI 
        sb.Replace("ো", "¿O") ' BengaliOO 
        sb.Replace("ৌ", "¿au") ' BengaliAU 
        sb.Replace("ঁ", "m'") ' Bengali Chandrabindu 
        sb.Replace("ং", "M") ' Bengali Anuswara 
        sb.Replace("ঃ", "H") ' BengaliVisarga 
        sb.Replace("্", "¿") ' BengaliVirama 
        sb.Replace("অ", "a") ' BengaliA 
        sb.Replace("আ", "A") ' BengaliAA 
        sb.Replace("ই", "i") ' BengaliI 
        sb.Replace("ঈ", "I") ' BengaliII 
        sb.Replace("উ", "u") ' BengaliU 
        sb.Replace("ঊ", "U") ' BengaliUU 
        sb.Replace("ঋ", "x") ' BengaliVocalic R 
        sb.Replace("ৠ", "X") ' BengaliVocalic RR 
        sb.Replace("ঌ", "q") ' BengaliVocalic L 
        sb.Replace("ৡ", "Q") ' BengaliVocalic LL 
        sb.Replace("ঌ", "q") ' BengaliVocalic LL
        sb.Replace("এ", "E") ' BengaliEE 
        sb.Replace("ঐ", "ai") ' BengaliAI 
        sb.Replace("ও", "O") ' BengaliOO 
        sb.Replace("ঔ", "au") ' BengaliAU 
        sb.Replace("ক", "ka") ' BengaliKA 
        sb.Replace("খ", "kha") ' BengaliKHA 
        sb.Replace("গ", "ga") ' BengaliGA 
        sb.Replace("ঘ", "gha") ' BengaliGHA 
        sb.Replace("ঙ", "ng'a") ' BengaliNGA 
        sb.Replace("চ", "ca") ' BengaliCA 
        sb.Replace("ছ", "cha") ' BengaliCHA 
        sb.Replace("জ", "ja") ' BengaliJA 
        sb.Replace("ঝ", "jha") ' BengaliJHA 
        sb.Replace("ঞ", "nj'a") ' BengaliNJA 
        sb.Replace("ট", "Ta") ' BengaliTTA 
        sb.Replace("ঠ", "Tha") ' BengaliTTHA 
        sb.Replace("ড", "Da") ' BengaliDDA 
        sb.Replace("ড়", "D'a") ' BengaliDDDHA 
        sb.Replace("ঢ", "Dha") ' BengaliDDHA 
        sb.Replace("ঢ়", "Dh'a") ' BengaliRHA 
        sb.Replace("ণ", "Na") ' BengaliNNA 
        sb.Replace("ত", "ta") ' BengaliTA 
        sb.Replace("থ", "tha") ' BengaliTHA 
        sb.Replace("দ", "da") ' BengaliDA 
        sb.Replace("ধ", "dha") ' BengaliDHA 
        sb.Replace("ন", "na") ' BengaliNA 
        sb.Replace("প", "pa") ' BengaliPA 
        sb.Replace("ফ", "pha") ' BengaliPHA 
        sb.Replace("ব", "ba") ' BengaliBA 
        sb.Replace("ভ", "bha") ' BengaliBHA 
        sb.Replace("ম", "ma") ' BengaliMA 
        sb.Replace("য", "ya") ' BengaliYA 
        sb.Replace("য়", "Ya") ' BengaliLightYYA 
        sb.Replace("র", "ra") ' BengaliRA 
        sb.Replace("ল", "la") ' BengaliLA 
        sb.Replace("শ", "sha") ' BengaliSHA 
        sb.Replace("ষ", "Sa") ' BengaliSSA 
        sb.Replace("স", "sa") ' BengaliSA 
        sb.Replace("হ", "ha") ' BengaliHA 
        sb.Replace("১", "1") ' Digit1 
        sb.Replace("২", "2") ' Digit2 
        sb.Replace("৩", "3") ' Digit3 
        sb.Replace("৪", "4") ' Digit4 
        sb.Replace("৫", "5") ' Digit5 
        sb.Replace("৬", "6") ' Digit6 
        sb.Replace("৭", "7") ' Digit7 
        sb.Replace("৮", "8") ' Digit8 
        sb.Replace("৯", "9") ' Digit9 
        sb.Replace("০", "0") ' Digit0 
        sb.Replace("।", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        sb.Replace("ॐ", "@M")
        ' Must stay after every consonant rule.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Manipuri shares the Bengali block. Its E and O signs map to lowercase "¿e" and "¿o", and its
    ''' independent vowels to "e" and "o", where Bengali uses "E" and "O". The output is not passed
    ''' through NuktaHandler.
    ''' </summary>
    Public Function Manipuri2Roman(ByVal strInput As String)
        ''Bengali Script Binary Encoding For Bengali2Roman Mapping 
        Dim sb As New StringBuilder
        ' Khanda ta becomes a plain "t" on the raw string, as in the other Bengali-block
        ' converters.
        strInput = strInput.Replace("ৎ", "t")
        sb.Append(strInput)
        sb.Replace("়", "'") ' EngNukt 
        sb.Replace("া", "¿A") ' BengaliAA 
        sb.Replace("ি", "¿i") ' BengaliI 
        sb.Replace("ী", "¿I") ' BengaliII 
        sb.Replace("ে", "¿e") ' BengaliEE 
        sb.Replace("ৈ", "¿ai") ' BengaliAI 
        sb.Replace("ো", "¿o") ' BengaliOO 
        sb.Replace("ৌ", "¿au") ' BengaliAU 
        sb.Replace("ৃ", "¿x") ' BengaliVocalic R 
        sb.Replace("ৠ", "X") ' BengaliVocalic RR 
        sb.Replace("ঌ", "q") ' BengaliVocalic L 
        sb.Replace("ৡ", "Q") ' BengaliVocalic LL 
        sb.Replace("়", "'¿a") ' Engnukta 

        sb.Replace("্", "¿") ' BengaliVirama  

        sb.Replace("ঁ", "m'") ' Bengali Chandrabindu 
        sb.Replace("ু", "¿u") ' BengaliU 
        sb.Replace("ূ", "¿U") ' BengaliUU 
        sb.Replace("ং", "M") ' Bengali Anuswara 
        sb.Replace("ঃ", "H") ' BengaliVisarga 
        sb.Replace("অ", "a") ' BengaliA 
        sb.Replace("আ", "A") ' BengaliAA 
        sb.Replace("ই", "i") ' BengaliI 
        sb.Replace("ঈ", "I") ' BengaliII 
        sb.Replace("উ", "u") ' BengaliU 
        sb.Replace("ঊ", "U") ' BengaliUU 
        sb.Replace("ঋ", "x") ' BengaliVocalic R 
        sb.Replace("ৠ", "X") ' BengaliVocalic RR 
        sb.Replace("ঌ", "q") ' BengaliVocalic L 
        sb.Replace("ৡ", "Q") ' BengaliVocalic LL 
        sb.Replace("ঌ", "q") ' BengaliVocalic LL
        sb.Replace("এ", "e") ' BengaliEE 
        sb.Replace("ঐ", "ai") ' BengaliAI 
        sb.Replace("ও", "o") ' BengaliOO 
        sb.Replace("ঔ", "au") ' BengaliAU 
        sb.Replace("ক", "ka") ' BengaliKA 
        sb.Replace("খ", "kha") ' BengaliKHA 
        sb.Replace("গ", "ga") ' BengaliGA 
        sb.Replace("ঘ", "gha") ' BengaliGHA 
        sb.Replace("ঙ", "ng'a") ' BengaliNGA 
        sb.Replace("চ", "ca") ' BengaliCA 
        sb.Replace("ছ", "cha") ' BengaliCHA 
        sb.Replace("জ", "ja") ' BengaliJA 
        sb.Replace("ঝ", "jha") ' BengaliJHA 
        sb.Replace("ঞ", "nj'a") ' BengaliNJA 
        sb.Replace("ট", "Ta") ' BengaliTTA 
        sb.Replace("ঠ", "Tha") ' BengaliTTHA 
        sb.Replace("ড", "Da") ' BengaliDDA 

        sb.Replace("ঢ", "Dha") ' BengaliDDHA 

        sb.Replace("ণ", "Na") ' BengaliNNA 
        sb.Replace("ত", "ta") ' BengaliTA 
        sb.Replace("থ", "tha") ' BengaliTHA 

        sb.Replace("দ", "da") ' BengaliDA 
        sb.Replace("ধ", "dha") ' BengaliDHA 
        sb.Replace("ন", "na") ' BengaliNA 
        sb.Replace("প", "pa") ' BengaliPA 
        sb.Replace("ফ", "pha") ' BengaliPHA 
        sb.Replace("ব", "ba") ' BengaliBA 
        sb.Replace("ভ", "bha") ' BengaliBHA 
        sb.Replace("ম", "ma") ' BengaliMA 
        sb.Replace("য", "ya") ' BengaliYA 
        sb.Replace("য়", "Ya") ' BengaliLightYYA 
        sb.Replace("র", "ra") ' BengaliRA 
        sb.Replace("ল", "la") ' BengaliLA 
        ' This letter gives "wa", matching the Assamese converter.
        sb.Replace("ৱ", "wa") ' BengaliLA 
        sb.Replace("শ", "sha") ' BengaliSHA 
        sb.Replace("ষ", "Sa") ' BengaliSSA 
        sb.Replace("স", "sa") ' BengaliSA 
        sb.Replace("হ", "ha") ' BengaliHA 

        sb.Replace("ড়", "D'a") ' BengaliDDDHA 
        sb.Replace("ঢ়", "Dh'a") ' BengaliRHA 

        sb.Replace("১", "1") ' Digit1 
        sb.Replace("২", "2") ' Digit2 
        sb.Replace("৩", "3") ' Digit3 
        sb.Replace("৪", "4") ' Digit4 
        sb.Replace("৫", "5") ' Digit5 
        sb.Replace("৬", "6") ' Digit6 
        sb.Replace("৭", "7") ' Digit7 
        sb.Replace("৮", "8") ' Digit8 
        sb.Replace("৯", "9") ' Digit9 
        sb.Replace("০", "0") ' Digit0 
        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        sb.Replace("ॐ", "@M")
        ' Must stay after every consonant rule.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Same plan; the output is not passed through NuktaHandler, so a nukta stays after the
    ''' inherent a.
    ''' </summary>
    Public Function Odia2Roman(ByVal strInput As String)
        '' Oriya Script Binary Encoding For Oriya2Roman Mapping 
        Dim sb As New StringBuilder
        sb.Append(strInput)
        ' Virama first, so a conjunct such as କ୍କ gives "ka¿ka" and then "kka".
        sb.Replace("୍", "¿") ' Oriya Virama 
        sb.Replace("଼", "'") ' Oriya Nukt 
        sb.Replace("ା", "¿A") ' Oriya AA 
        sb.Replace("ି", "¿i") ' Oriya I 
        sb.Replace("ୀ", "¿I") ' Oriya II 
        sb.Replace("ୁ", "¿u") ' Oriya Vowel U 
        sb.Replace("ୂ", "¿U") ' Oriya UU 
        sb.Replace("ୃ", "¿x") ' Vocalic R 
        sb.Replace("ୄ", "¿X") ' Vocalic RR 
        sb.Replace("ୢ", "¿q") ' Vocalic L 
        sb.Replace("ୣ", "¿Q") ' Vocalic LL 
        sb.Replace("େ", "¿e") ' Oriya Vowel EE 
        sb.Replace("ୈ", "¿ai") ' Oriya AI 
        sb.Replace("ୋ", "¿o") ' Oriya Vowel OO 
        sb.Replace("ୌ", "¿au") ' Oriya Vowel AU 
        sb.Replace("ଁ", "m'") ' Oriya Chandrabindu 
        sb.Replace("ଂ", "M") ' Oriya Sign Anusvara 
        sb.Replace("ଃ", "H") ' Oriya Sign Visarga 
        sb.Replace("ଅ", "a") ' Oriya A 
        sb.Replace("ଆ", "A") ' Oriya AA 
        sb.Replace("ଇ", "i") ' Oriya I 
        sb.Replace("ଈ", "I") ' Oriya II 
        sb.Replace("ଉ", "u") ' Oriya U 
        sb.Replace("ଊ", "U") ' Oriya UU 
        sb.Replace("ଋ", "x") ' Oriya R 
        sb.Replace("ୠ", "X") ' Oriya RR 
        sb.Replace("ଌ", "q") ' Oriya L 
        sb.Replace("ୡ", "Q") ' Oriya LL 
        sb.Replace("ଏ", "e") ' Oriya E 
        sb.Replace("ଐ", "ai") ' Oriya AI 
        sb.Replace("ଓ", "o") ' Oriya O 
        sb.Replace("ଔ", "au") ' Oriya AU 
        sb.Replace("କ", "ka") ' Oriya ka 
        sb.Replace("ଖ", "kha") ' Oriya kha 
        sb.Replace("ଗ", "ga") ' Oriya GA 
        sb.Replace("ଘ", "gha") ' Oriya GHA 
        sb.Replace("ଙ", "ng'a") ' Oriya NGA 
        sb.Replace("ଚ", "ca") ' Oriya CA 
        sb.Replace("ଛ", "cha") ' Oriya Cha 
        sb.Replace("ଜ", "ja") ' Oriya JA 
        sb.Replace("ଝ", "jha") ' Oriya JHA 
        sb.Replace("ଞ", "nj'a") ' Oriya NJA 
        sb.Replace("ଟ", "Ta") ' Oriya TTA 
        sb.Replace("ଠ", "Tha") ' Oriya tta 
        sb.Replace("ଡ", "Da") ' Oriya DDA 
        sb.Replace("ଢ", "Dha") ' Oriya DDHA 
        sb.Replace("ଣ", "Na") ' Oriya NNA 
        sb.Replace("ତ", "ta") ' Oriya TA 
        sb.Replace("ଥ", "tha") ' Oriya THA 
        sb.Replace("ଦ", "da") ' Oriya DA 
        sb.Replace("ଧ", "dha") ' Oriya DHA 
        sb.Replace("ନ", "na") ' Oriya NA 
        sb.Replace("ପ", "pa") ' Oriya PA 
        sb.Replace("ଫ", "pha") ' Oriya PHA 
        sb.Replace("ବ", "ba") ' Oriya BA 
        sb.Replace("ଭ", "bha") ' Oriya BHA 
        sb.Replace("ମ", "ma") ' Oriya MA 
        sb.Replace("ଯ", "ya") ' Oriya YA 
        sb.Replace("ର", "ra") ' Oriya RA 
        sb.Replace("ଳ", "La") ' Oriya LLA 
        sb.Replace("ଲ", "la") ' Oriya LA 
        sb.Replace("ୱ", "wa") ' Oriya VA 
        sb.Replace("ଶ", "sha") ' Oriya SHA 
        sb.Replace("ଷ", "Sa") ' Oriya SSA 
        sb.Replace("ସ", "sa") ' Oriya SA 
        sb.Replace("ହ", "ha") ' Oriya HA 
        ' YYA gives "Ya", the same form as the Bengali and Devanagari YYA.
        sb.Replace("ୟ", "Ya") ' Oriya YYA 
        sb.Replace("।", ".") ' Oriya Full stop 
        sb.Replace("॥", "..") ' Oriya Double Fulstop 
        sb.Replace("୦", "0") ' Oriya Digit Zero 
        sb.Replace("୧", "1") ' Oriya Digit One 
        sb.Replace("୨", "2") ' Oriya Digit Two 
        sb.Replace("୩", "3") ' Oriya Digit Three 
        sb.Replace("୪", "4") ' Oriya Digit Four 
        sb.Replace("୫", "5") ' Oriya Digit Five 
        sb.Replace("୬", "6") ' Oriya Digit Six 
        sb.Replace("୭", "7") ' Oriya Digit Seven 
        sb.Replace("୮", "8") ' Oriya Digit Eight 
        sb.Replace("୯", "9") ' Oriya Digit Nine 
        sb.Replace("৷", ".") ' Fulstop
        sb.Replace("॥", "..") ' Doublefulstop
        ' Must stay after every consonant rule.
        sb.Replace("a'¿", "'")
        sb.Replace("a¿", "")
        Return sb.ToString

    End Function


End Class
End Namespace
