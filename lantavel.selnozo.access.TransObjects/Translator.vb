<CLSCompliant(False)> _
Public Class Translator
    ''' <summary>
    ''' Fallback language when a row lacks the requested translation; getTranslation always falls
    ''' back to eLanguage.en directly.
    ''' </summary>
    Private Const _DEFAULTLANGUAGE As TransDef.eLanguage = TransDef.eLanguage.en
    ''' <summary>
    ''' Relative path, resolved against the process's current directory; createDictionary loads it
    ''' whenever the given source fails to parse.
    ''' </summary>
    Private Const _DEFAULTTRANSLATIONFILE As String = ".\Translation.txt"
    ''' <summary>
    ''' Must appear at character position 0 of the first line, or loading throws "Wrong magic".
    ''' </summary>
    Private Const _TRANSLATIONFILEMAGIC = "selnozo.access_translation_file"
    Private Const _MESSAGECAPTION As String = "Message"
    Private Const _CONTEXTCAPTION As String = "Context"
    Private Const _COMMENTCHAR As String = "#"
    Private Const _BUILDTIMETRANSLATIONSTRING As String = ""

    Private _supportedLanguages As New List(Of TransDef.eLanguage)
    ''' <summary>
    ''' Keyed by context, message and language; only parseAndBuildDictionary fills it, while
    ''' getTranslation reads _parsedRows.
    ''' </summary>
    Private _messageDict As New Dictionary(Of messageLanguageKey, String)
    ''' <summary>
    ''' Maps a tab-separated column index to its language; indices 0 and 1 hold context and message,
    ''' so language columns start at 2.
    ''' </summary>
    Private _columnDict As New Dictionary(Of Integer, TransDef.eLanguage)
    Private _markUnknown As Boolean = True
    Private _markTried As Boolean = True
    ''' <summary>
    ''' Lazy cache of split rows, keyed "context::message", holding only the non-empty language
    ''' cells.
    ''' </summary>
    Private _parsedRows As New Dictionary(Of String, Dictionary(Of TransDef.eLanguage, String))
    ''' <summary>
    ''' Every data row, split on tabs and keyed "context::message"; the first row with a given key
    ''' wins.
    ''' </summary>
    Private _rawRows As New Dictionary(Of String, String())

    ''' <summary>
    ''' Used as a dictionary key; the default structure equality compares all three fields, so
    ''' identical text in another context or language is a distinct key.
    ''' </summary>
    Private Structure messageLanguageKey
        Public message As String
        Public language As TransDef.eLanguage
        Public context As String

        Public Sub New(ByVal context As String, ByVal message As String, ByVal language As TransDef.eLanguage)
            Me.message = message
            Me.language = language
            Me.context = context
        End Sub
    End Structure

    ''' <summary>initializes a translator</summary>
    ''' <param name="path"></param>
    ''' <remarks></remarks>
    Public Sub init(ByVal path As String)
        ' Discards everything loaded before; if the path cannot be parsed, the default translation
        ' file is loaded instead.
        createDictionary(path)
    End Sub

    ''' <summary>initializes a translator from content</summary>
    ''' <param name="content">a list of strings, first contains magicstring</param>
    ''' <remarks></remarks>
    Public Sub init(ByVal content As List(Of String))
        ' Element 0 must start with the magic string, element 1 is the column header and element 2
        ' the supported-language flags.
        createDictionary(content)
    End Sub


    ''' <summary>gets or sets the behaviour of the translator function, that marks all tried translations</summary>
    ''' <value>True, if all tries should be marked, false otherwise</value>
    ''' <returns>true, if tried translations should be marked, false otherwise</returns>
    ''' <remarks></remarks>
    Public Property markTriedTranslations() As Boolean
        Get
            Return _markTried
        End Get
        Set(ByVal value As Boolean)
            _markTried = value
        End Set
    End Property

    ''' <summary>gets or sets the behaviour of the translator function, that marks unknown translations</summary>
    ''' <value>true, if unknown translations should be marked, false otherwise</value>
    ''' <returns>true, if unknown translations are marked, false otherwise</returns>
    ''' <remarks></remarks>
    Public Property markUnknownTranslations() As Boolean
        Get
            Return _markUnknown
        End Get
        Set(ByVal value As Boolean)
            _markUnknown = value
        End Set
    End Property


    ''' <summary>returns the translation for the given context and message</summary>
    ''' <param name="Context"></param>
    ''' <param name="Message"></param>
    ''' <param name="language"></param>
    ''' <returns>translated string or message itself</returns>
    ''' <remarks></remarks>
    Public Function getTranslation(ByVal Context As String, ByVal Message As String, ByVal language As TransDef.eLanguage) As String
        ' mark flags a fallback result (unknown), mark2 flags any result of this function (tried);
        ' each is empty when its property is False.
        Dim mark As String
        Dim mark2 As String
        If _markUnknown Then
            mark = "*"
        Else
            mark = ""
        End If

        If _markTried Then
            mark2 = "_"
        Else
            mark2 = ""
        End If

        Try
            ' Same key format that HandleLine uses for _rawRows.
            Dim inputObj As String = Context & "::" & Message
            If Not _parsedRows.ContainsKey(inputObj) Then
                ' Rows are parsed into per-language dictionaries only on first request and then
                ' cached in _parsedRows.
                If _rawRows.ContainsKey(inputObj) Then
                    ' ParseLine throws if a non-empty cell sits in a column with no language; the
                    ' Catch below then returns the message with a doubled unknown mark.
                    _parsedRows.Add(inputObj, ParseLine(_rawRows(inputObj)))
                End If
            End If
            If _parsedRows.ContainsKey(inputObj) Then
                With _parsedRows(inputObj)
                    If .ContainsKey(language) Then
                        ' Hebrew text is reversed character by character before it is returned.
                        If language = TransDef.eLanguage.he Then
                            Return mark2 & reverseString(.Item(language))
                        End If
                        Return mark2 & .Item(language)
                    End If
                    ' With both marks on, a row holding en "Save" but no fr cell returns "*_Save"
                    ' for fr, while a de cell "Speichern" requested as de gives "_Speichern".
                    If .ContainsKey(TransDef.eLanguage.en) Then
                        Return mark & mark2 & .Item(TransDef.eLanguage.en)
                    End If
                End With


            End If
            ' Reached when the key is not loaded or the row has neither the language nor English;
            ' e.g. "*_Open" for message "Open".
            Return mark & mark2 & Message
        Catch ex As Exception
            ' The unknown mark is doubled to tell a failure apart from a plain miss: "**_Open".
            Return mark & mark & mark2 & Message
        End Try

    End Function

    ''' <summary>
    ''' Builds a language-to-text map from cells 2 onward; empty cells are skipped so getTranslation
    ''' falls back to English for them.
    ''' </summary>
    Private Function ParseLine(fields As String()) As Dictionary(Of TransDef.eLanguage, String)

        Dim d As New Dictionary(Of TransDef.eLanguage, String)
        For i1 As Integer = 2 To fields.Length - 1
            If Not String.IsNullOrEmpty(fields(i1)) Then
                d.Add(_columnDict(i1), fields(i1))
            End If

        Next

        Return d
    End Function

    Private Function reverseString(ips As String) As String
        Dim sb As New System.Text.StringBuilder()
        ' Walks UTF-16 code units from last to first, so "abc" becomes "cba".
        For i1 As Integer = ips.Length To 1 Step -1
            sb.Append(ips.Substring(i1 - 1, 1))
        Next
        Return sb.ToString()

    End Function


    ''' <summary>
    ''' Returns the internal list itself, so changes made by callers affect getLanguageName and
    ''' getLanguageCode; a reload clears it.
    ''' </summary>
    Public ReadOnly Property supportedLanguages() As List(Of TransDef.eLanguage)
        Get
            Return _supportedLanguages
        End Get
    End Property

    ''' <summary>returns the languagename for the given language</summary>
    ''' <param name="language"></param>
    ''' <returns>languagename in the given language, english name, if Translator does not know</returns>
    ''' <remarks></remarks>
    Public Function getLanguageName(ByVal language As TransDef.eLanguage) As String

        ' Only languages whose flag row said "true" are accepted, even if the file has a column
        ' for the language.
        If Not _supportedLanguages.Contains(language) Then
            Throw New ApplicationException("Language " & language.ToString & " not supported")
        End If
        ' The name comes from the row with context "meta" and message "Languagename", so it
        ' carries the marks set by the two mark properties.
        Return getTranslation("meta", "Languagename", language)

    End Function

    Public Function getLanguageCode(ByVal languageName As String) As TransDef.eLanguage
        For Each l As TransDef.eLanguage In _supportedLanguages
            ' Names are compared as getLanguageName returns them, marks included, so languageName
            ' must be produced under the same mark settings.
            If getLanguageName(l) = languageName Then
                Return l
            End If
        Next
        Throw New ApplicationException("LanguageName " & languageName & " could not be parsed")
    End Function

    Private Sub createDictionary(ByVal path As String)
        ' Any exception from the given path, such as a missing file or wrong magic, triggers the
        ' fallback; the original exception is not kept.
        Try
            ParseAndBuildDictionaryNew(path)
        Catch ex2 As Exception
            Try
                ParseAndBuildDictionaryNew(_DEFAULTTRANSLATIONFILE)
            Catch ex As Exception
                ' Raised only when the default file fails as well.
                Throw New ApplicationException("No translation source could be parsed")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Same fallback as the path overload: if the content fails, the default file is read from
    ''' disk.
    ''' </summary>
    Private Sub createDictionary(content As List(Of String))
        Try
            ParseAndBuildDictionaryNew(content)
        Catch ex2 As Exception
            Try
                ParseAndBuildDictionaryNew(_DEFAULTTRANSLATIONFILE)
            Catch ex As Exception
                Throw New ApplicationException("No translation source could be parsed")
            End Try
        End Try
    End Sub

    Private Function ReadAllText(path As String) As String
        Using source As New System.IO.StreamReader(path)
            Return source.ReadToEnd
        End Using
    End Function

    Private Sub ParseAndBuildDictionaryNew(path As String)
        ' All state is cleared before reading, so a failure midway leaves a partly filled
        ' translator until the fallback reload.
        _messageDict.Clear()
        _columnDict.Clear()
        _parsedRows.Clear()
        _rawRows.Clear()
        _supportedLanguages.Clear()

        Using source As New System.IO.StreamReader(path)
            Dim counter As Integer = 0
            While Not source.EndOfStream
                HandleLine(source.ReadLine, counter)

                counter += 1
            End While
        End Using

    End Sub

    Private Sub ParseAndBuildDictionaryNew(content As List(Of String))
        _messageDict.Clear()
        _columnDict.Clear()
        _parsedRows.Clear()
        _rawRows.Clear()
        _supportedLanguages.Clear()

        Dim counter As Integer = 0
        For Each s As String In content
            HandleLine(s, counter)
            counter += 1
        Next
    End Sub

    Private Sub HandleLine(line As String, lineNumber As Integer)
        ' Static locals in an instance method live per instance; it holds the header line until
        ' the flag line arrives.
        Static metaMessage As String = ""
        Select Case lineNumber
            Case 0
                If line.IndexOf(_TRANSLATIONFILEMAGIC) <> 0 Then
                    Throw New ApplicationException("Wrong magic")
                End If
            Case 1
                metaMessage = line
            Case 2
                ' Counts every header field, Context and Message included, so a language's index
                ' matches its cell position in data rows.
                Dim counter As Integer = 0
                Dim lang As TransDef.eLanguage
                For Each f As String In metaMessage.Split(vbTab.ToCharArray)
                    Select Case f
                        ' These captions and empty fields name no language and get no entry in
                        ' _columnDict.
                        Case _CONTEXTCAPTION, _MESSAGECAPTION, ""
                            'do nothing

                        Case Else
                            Try
                                ' Case-insensitive, so "EN" and "en" both map to eLanguage.en.
                                lang = CType([Enum].Parse(GetType(TransDef.eLanguage), f, True), TransDef.eLanguage)

                            Catch ex As Exception
                                Throw New ApplicationException("language identifier " & f & " could not be parsed")
                            End Try
                            _columnDict.Add(counter, lang)
                            ' Header "Context, Message, en, de" with flags "", "", "true", "false"
                            ' (tab-separated) gives _columnDict {2: en, 3: de} and supports only
                            ' en; a flag row with fewer fields throws and triggers the fallback.
                            If line.Split(vbTab.ToCharArray)(counter).ToLower = "true" Then
                                _supportedLanguages.Add(lang)

                            End If


                    End Select

                    counter += 1

                Next
            Case Else
                If Not String.IsNullOrEmpty(line) Then
                    If Not line.StartsWith(_COMMENTCHAR) Then
                        Dim strings As String() = line.Split(vbTab.ToCharArray)

                        ' Rows need context, message and at least one language cell; shorter or
                        ' commented lines are dropped silently.
                        If strings.Length >= 3 Then
                            Try
                                Dim key As String = strings(0) & "::" & strings(1)
                                If Not _rawRows.ContainsKey(key) Then
                                    _rawRows.Add(key, strings)
                                End If

                            Catch ex As Exception

                            End Try

                        End If
                    End If
                End If
        End Select
    End Sub

    Private Sub parseAndBuildDictionary(ByVal filestring As String)
        _messageDict.Clear()
        ' Dropping LF before splitting on CR (byte 13) handles both CRLF and CR-only line endings.
        filestring = filestring.Replace(vbLf, "")
        Dim d() As String = filestring.Split(System.Text.Encoding.ASCII.GetChars(New Byte() {13}))
        ' Needs the three header lines plus at least two more lines.
        If d.Length < 5 Then
            Throw New ApplicationException("Wrong file format")

        End If
        parseHeader(d)
        ' Data rows start after the magic, header and flag lines.
        For i As Integer = 3 To d.Length - 1
            Dim z As String = d(i)
            ' Calls the String overload, which fills _messageDict, not _rawRows.
            ParseLine(z)
        Next

    End Sub


    Private Sub parseHeader(ByVal lines As String())
        If lines(0).IndexOf(_TRANSLATIONFILEMAGIC) <> 0 Then
            Throw New ApplicationException("Wrong magic")
        End If
        _columnDict.Clear()
        Dim counter As Integer = 0
        Dim lang As TransDef.eLanguage
        For Each f As String In lines(1).Split(vbTab.ToCharArray)
            Select Case f
                Case _CONTEXTCAPTION, _MESSAGECAPTION, ""
                    'do nothing
                Case Else
                    Try
                        lang = CType([Enum].Parse(GetType(TransDef.eLanguage), f, True), TransDef.eLanguage)

                    Catch ex As Exception
                        Throw New ApplicationException("language identifier " & f & " could not be parsed")
                    End Try
                    _columnDict.Add(counter, lang)
                    If lines(2).Split(vbTab.ToCharArray)(counter).ToLower = "true" Then
                        _supportedLanguages.Add(lang)
                    End If
            End Select
            counter += 1
        Next


    End Sub

    Private Sub ParseLine(ByVal line As String)
        If line.StartsWith(_COMMENTCHAR) Then
            Exit Sub
        End If
        Dim t() As String = line.Split(vbTab.ToCharArray)
        ' Rows must have exactly one cell per language plus context and message; two languages
        ' means exactly four fields.
        If t.Length <> _columnDict.Count + 2 Then
            Exit Sub
        End If

        Try
            For i As Integer = 2 To t.Length - 1
                If Not String.IsNullOrEmpty(t(i)) Then
                    Dim k As New messageLanguageKey(t(0), t(1), _columnDict(i))
                    ' The first row for a context, message and language wins; later duplicates are
                    ' ignored.
                    If Not _messageDict.ContainsKey(k) Then
                        _messageDict.Add(k, t(i))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' ApplicationException subtype that takes a message and, optionally, an inner exception as its
''' cause.
''' </summary>
Public Class UnknownTypeException
    Inherits ApplicationException

    Public Sub New(ByVal msg As String, ByVal ex As Exception)
        MyBase.New(msg, ex)
    End Sub

    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class
