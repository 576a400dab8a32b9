' Loads a translation table from an XML language file and keeps it as a dictionary from fixed
' English interface strings to the text shown for them. It serves lookups to the rest of the
' program and records every string a lookup could not find. LanguageData reads the file in its
' constructor; when nothing usable was loaded, it rebuilds the table from its built-in literal
' list and writes the file back. Its Translate methods then look strings up, and text and HTML
' exports plus ReadFromFile let a translator round-trip the keys through plain files.
' LanguageEquivalent applies the lookups to WPF controls in place and fetches machine translations
' from a web page, which AutoTranslate combines with the culture pair from LanguageSettings.
' Option Compare Text makes the = and Select Case string comparisons in this file
' case-insensitive, but dictionary lookups stay case-sensitive because they use the dictionary's
' own comparer.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Types declared inside a module are reachable by their own names wherever the module's namespace
''' is in scope, so callers can write LanguageData rather than qualifying it with the module name.
''' </summary>
Public Module moduleLANG

    ''' <summary>
    ''' Language data class
    ''' </summary>
    ''' <remarks>This class loads the strings from a particular language file, stores them into a dictionary and provides for translations 
    ''' upon request from the main program</remarks>
    Public Class LanguageData
        ''' <summary>
        ''' Full path of the XML language file. Both constructors set it, and WriteXMLData falls
        ''' back to it when given no name. The Yes answer in ReadFromFile and the confirmed save in
        ''' AutoTranslate also write to this path, so those paths overwrite the file this object was
        ''' loaded from.
        ''' </summary>
        Private _filename As String
        Private _fileContents As String
        ''' <summary>
        ''' Maps each English literal to the text to display for it. Once either constructor has
        ''' finished this is never Nothing, because it is either filled from the file or built by
        ''' CreateDictionary, so the other members read it without checks. ReadFromFile,
        ''' AutoTranslate and WriteHTMLDictionary replace it wholesale, and AddTranslation extends
        ''' it.
        ''' </summary>
        Private _languageDictionary As Dictionary(Of String, String)
        ''' <summary>
        ''' Translated-to-original map built on the first ReverseTranslate call and kept from then
        ''' on. Replacing or extending _languageDictionary afterwards does not rebuild it.
        ''' </summary>
        Private _revLangDict As Dictionary(Of String, String)
        ''' <summary>
        ''' Outcome flag read through TranslationFound. TryTranslate sets it on both hits and
        ''' misses, while DoTranslate and the Translate catch paths only ever set it to True. After
        ''' a Translate miss it therefore stays set until a later TryTranslate hit clears it.
        ''' </summary>
        Private _itemNotFound As Boolean
        ''' <summary>
        ''' _langFrom, _langTo and _vers hold the orig, trans and ver definitions read from the
        ''' file. WriteXMLData fills any empty one with en-us, en-us or 0 before saving, which also
        ''' changes what UserLanguage and FileVersion report afterwards.
        ''' </summary>
        Private _langFrom As String
        ''' <summary>
        ''' Starts as an empty string, so UserLanguage returns an empty string when the file had no
        ''' trans definition and no save has run yet.
        ''' </summary>
        Private _langTo As String = ""
        Private _vers As String
        ''' <summary>
        ''' Load state set by GetContents. It is -1 when the file is missing or its XML could not be
        ''' loaded; otherwise it starts at 0 and counts the lang entries actually added. The
        ''' constructors rebuild and save whenever it ends below 1, so a file that parses but holds
        ''' no usable entries is treated like a missing one.
        ''' </summary>
        Private _langDataLoaded As Integer
        ''' <summary>
        ''' Every string a Translate call failed to find, in call order and including repeats. It is
        ''' created on the first miss and is read only by WriteMissingItems.
        ''' </summary>
        Private _itemsNotFound As List(Of String)

        ''' <summary>
        ''' Loads the given file. When GetContents leaves the count below 1, the table is built from
        ''' the literal list and written back to the same path. For a missing or unloadable file the
        ''' table is still Nothing at that point, so TryTranslate misses for every literal and each
        ''' one maps to itself.
        ''' </summary>
        Public Sub New(ByVal Filename As String)
            _filename = Filename
            Call GetContents()
            If _langDataLoaded < 1 Then  'only read once
                ' CreateDictionary has to run before WriteXMLData, which enumerates
                ' _languageDictionary. For a missing file the table would otherwise still be
                ' Nothing when it is written.
                _languageDictionary = CreateDictionary()
                WriteXMLData(Filename)
            End If
        End Sub

        ''' <summary>
        ''' Same steps as the other constructor, but with the fixed file name userLanguage.xml in a
        ''' subfolder of the current user's roaming application-data folder. The path is joined by
        ''' plain concatenation with a trailing backslash, and nothing here creates the folder.
        ''' </summary>
        Public Sub New()
            Dim Filename As String = "userLanguage.xml"
            ' SpecialFolder.ApplicationData resolves per user, so each Windows account gets its
            ' own language file.
            Dim Location As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\valvatix\"
            _filename = Location & Filename
            Call GetContents()
            If _langDataLoaded < 1 Then  'only read once
                _languageDictionary = CreateDictionary()
                ' Writes to the same combined path that was stored in _filename, so later saves
                ' without a name go to the same file.
                WriteXMLData(Location & Filename)
            End If
        End Sub


        'properties from Main Program Reference, read only
        Public ReadOnly Property TranslationFound As Boolean
            Get
                ' Negates _itemNotFound, so it starts True and otherwise follows the rules on that
                ' field. It describes the most recent lookup that touched the flag, not the whole
                ' session.
                Return Not _itemNotFound
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                ' Number of keys in the table. Right after construction this is either the count
                ' of entries loaded from the file or the size of the literal list.
                Return _languageDictionary.Count
            End Get
        End Property

        Public ReadOnly Property UserLanguage As String
            Get
                Return _langTo
            End Get
        End Property

        Public ReadOnly Property FileLocation As String
            Get
                Return _filename
            End Get
        End Property

        ''' <summary>
        ''' Setting this only changes what the next WriteXMLData writes. An empty or Nothing value
        ''' is saved as 0 and the field is changed to 0 as well.
        ''' </summary>
        Public Property FileVersion As String
            Get
                Return _vers
            End Get
            Set(value As String)
                _vers = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the table from the current literal list, then exports the keys through the
        ''' text-file dialog of WriteTranslationsToTXTFile. Translations are kept for literals that
        ''' still exist, new literals map to themselves, and keys no longer listed are dropped. The
        ''' rebuilt table replaces the one in memory but is not written to XML here.
        ''' </summary>
        Public Sub WriteHTMLDictionary()
            Dim LanguageDict As Dictionary(Of String, String)
            ' CreateDictionary reads the old table through TryTranslate while it builds the new
            ' one. The assignment therefore has to follow this call; doing it earlier would make
            ' every literal map to itself.
            LanguageDict = CreateDictionary()
            _languageDictionary = LanguageDict
            WriteTranslationsToTXTFile()
        End Sub

        ''' <summary>
        ''' Parses the language file into _languageDictionary and the three definition fields. The
        ''' expected layout is a lang root holding dat elements with type lang, whose first and
        ''' second child nodes carry the original and translated text. It also holds def elements
        ''' with type orig, trans or ver, whose first child carries the value. Children are taken by
        ''' position, not by element name, so a comment or any other node placed before them shifts
        ''' which text is read.
        ''' </summary>
        Private Sub GetContents()
            ' A missing file leaves _languageDictionary untouched, which during construction means
            ' it stays Nothing for the constructor's rebuild.
            If Not My.Computer.FileSystem.FileExists(_filename) Then
                _langDataLoaded = -1
                Exit Sub
            Else  'file found
                _langDataLoaded = 0  'set the loading level to successful

            End If

            'read data here
            Try
                Dim xmlDox As New Xml.XmlDocument
                Dim xmlList As Xml.XmlNodeList
                Dim xmlNode As Xml.XmlNode
                Dim DType As String

                ' An exception from Load or from either SelectNodes call skips straight to the
                ' outer Catch. Nothing past that point is read.
                xmlDox.Load(_filename)
                xmlList = xmlDox.SelectNodes("/lang/dat")

                ' The table is created only after Load has succeeded, so XML that fails to load
                ' leaves it Nothing and every literal later maps to itself.
                _languageDictionary = New Dictionary(Of String, String)
                For Each xmlNode In xmlList
                    Try
                        'node part
                        DType = xmlNode.Attributes.GetNamedItem("type").Value
                        If DType = "lang" Then
                            Dim Key As String = xmlNode.ChildNodes.Item(0).InnerText
                            Dim Value As String = xmlNode.ChildNodes.Item(1).InnerText
                            ' Add throws on an original that is already present. The first
                            ' occurrence in the file therefore wins, and later duplicates are
                            ' skipped by the same Catch without being counted.
                            _languageDictionary.Add(Key, Value)
                            ' Counts only entries that were actually added. The constructors
                            ' compare this count with 1 to decide whether to rebuild and overwrite
                            ' the file.
                            _langDataLoaded += 1
                        End If
                    Catch ex As Exception

                    End Try
                Next

                'other definitions meta-data
                xmlList = xmlDox.SelectNodes("/lang/def")
                ' Definitions are read the same way as entries. An unknown type is ignored, and a
                ' repeated type overwrites the earlier value, so the last one in the file wins.
                For Each xmlNode In xmlList
                    Try
                        'node part
                        DType = xmlNode.Attributes.GetNamedItem("type").Value
                        If DType = "orig" Then
                            _langFrom = xmlNode.ChildNodes.Item(0).InnerText
                        ElseIf DType = "trans" Then
                            _langTo = xmlNode.ChildNodes.Item(0).InnerText
                        ElseIf DType = "ver" Then
                            _vers = xmlNode.ChildNodes.Item(0).InnerText
                        End If
                    Catch ex As Exception

                    End Try
                Next

            Catch ex As Exception
                ' Setting -1 makes the calling constructor rebuild the table and save it to the
                ' same path. A file whose XML cannot be loaded is therefore replaced by an
                ' untranslated table.
                _langDataLoaded = -1
            End Try


        End Sub

        ''' <summary>
        ''' Serializes the definitions and the whole table to XML and saves it, replacing any
        ''' existing file at the target path without asking. An empty or omitted name means
        ''' _filename. GetContents reads this output back, so the element layout and type attributes
        ''' written here must stay in step with what it looks for.
        ''' </summary>
        Public Sub WriteXMLData(Optional ByVal FileName As String = "")
            'overwrites existing file unless filename is supplied
            Dim Filename1 As String

            If FileName = "" Then
                Filename1 = _filename
            Else
                Filename1 = FileName
            End If

            'error checking
            If _langFrom Is Nothing OrElse _langFrom = "" Then
                _langFrom = "en-us"
            End If

            If _langTo Is Nothing OrElse _langTo = "" Then
                _langTo = "en-us"
            End If

            If _vers Is Nothing OrElse _vers = "" Then
                _vers = "0"
            End If

            'main part
            Dim X_XNDoc As New Xml.XmlDocument
            Dim X_XNSpec1 As Xml.XmlDeclaration
            Dim X_XEMeasure As Xml.XmlElement
            Dim X_XEBaseElem As Xml.XmlElement
            Dim X_XNOrig As Xml.XmlElement  'holds original language 
            Dim X_XNTrans As Xml.XmlElement  'holds translated language 
            Dim X_XNVer As Xml.XmlElement  'holds version number of dictionary
            Dim X_XEnglish As Xml.XmlElement
            Dim X_XLanguage As Xml.XmlElement

            'create some elements
            X_XNSpec1 = X_XNDoc.CreateXmlDeclaration("1.0", "Unicode", Nothing)
            X_XEMeasure = X_XNDoc.CreateElement("lang")
            ' The document is still empty, so DocumentElement is Nothing. InsertBefore with a
            ' Nothing reference node appends, which places the declaration as the first child
            ' ahead of the root added later.
            X_XEBaseElem = X_XNDoc.DocumentElement

            'create the document sequence
            X_XNDoc.InsertBefore(X_XNSpec1, X_XEBaseElem)

            '*********************
            ' define original
            '*********************
            'create the node and append it to body
            X_XNOrig = X_XNDoc.CreateElement("def")
            X_XLanguage = X_XNDoc.CreateElement("language")

            'append the attributes and values
            X_XNOrig.SetAttribute("type", "orig")
            ' GetContents reads only the text of the first child of each def, so the element name
            ' language is not checked when the file is read back.
            X_XLanguage.InnerText = _langFrom

            'add everything to the model
            X_XNOrig.AppendChild(X_XLanguage)
            X_XEMeasure.AppendChild(X_XNOrig)
            ' The same root is appended to the document again after each section. AppendChild on a
            ' node already in the tree moves it to the end, and because it is the only element,
            ' the document still ends up with one declaration followed by one root.
            X_XNDoc.AppendChild(X_XEMeasure)

            '*********************
            ' define translated language pair 2>  (order important)
            '*********************
            'create the node and append it to body
            X_XNTrans = X_XNDoc.CreateElement("def")
            X_XLanguage = X_XNDoc.CreateElement("language")

            'append the attributes and values
            X_XNTrans.SetAttribute("type", "trans")
            ' Filled from _langTo, which the defaults step has already made non-empty.
            X_XLanguage.InnerText = _langTo

            'add everything to the model
            X_XNTrans.AppendChild(X_XLanguage)
            X_XEMeasure.AppendChild(X_XNTrans)
            X_XNDoc.AppendChild(X_XEMeasure)

            '*********************
            ' define version (order important)
            '*********************
            'create the node and append it to body
            X_XNVer = X_XNDoc.CreateElement("def")
            ' The version sits in an element named value rather than language. GetContents does
            ' not mind, since it reads the first child by position.
            X_XLanguage = X_XNDoc.CreateElement("value")

            'append the attributes and values
            X_XNVer.SetAttribute("type", "ver")
            X_XLanguage.InnerText = _vers

            'add everything to the model
            X_XNVer.AppendChild(X_XLanguage)
            X_XEMeasure.AppendChild(X_XNVer)
            X_XNDoc.AppendChild(X_XEMeasure)

            'loop and add all the translation entrires as a node
            '********************

            'add everything to the model
            For Each item As KeyValuePair(Of String, String) In _languageDictionary
                'data entries
                Dim X_XEData As Xml.XmlElement
                Dim X_XEEngElem As Xml.XmlElement
                Dim X_XESpecElem As Xml.XmlElement

                'create the node
                X_XEData = X_XNDoc.CreateElement("dat")
                ' Each entry becomes a dat element with type lang holding original and then
                ' translated. That child order matters, because GetContents reads Item(0) as the
                ' key and Item(1) as the value.
                X_XEEngElem = X_XNDoc.CreateElement("original")
                X_XESpecElem = X_XNDoc.CreateElement("translated")

                'add attributes and insert the content
                X_XEData.SetAttribute("type", "lang")
                ' Setting InnerText stores plain text that is escaped when saved, so keys and
                ' translations containing characters such as < or & survive the round trip through
                ' GetContents.
                X_XEEngElem.InnerText = item.Key
                X_XESpecElem.InnerText = item.Value

                'add to the tree structure
                X_XEData.AppendChild(X_XEEngElem)
                X_XEData.AppendChild(X_XESpecElem)
                X_XEMeasure.AppendChild(X_XEData)
                ' Entries are written in the table's enumeration order. After a rebuild from the
                ' literal list this is the literal list's order, which is also the order later
                ' text exports use.
                X_XNDoc.AppendChild(X_XEMeasure)
            Next

            ' Nothing here catches exceptions, so an invalid path or a folder that does not exist
            ' surfaces to the caller. During construction that is the constructor's caller.
            X_XNDoc.Save(Filename1)
        End Sub

        ''' <summary>
        ''' Builds the reverse map from the literal list rather than from the table's own keys. Keys
        ''' that exist only in a loaded file, or were added by AddTranslation, therefore get no
        ''' reverse entry, and literals missing from the table are skipped. Add throws if two
        ''' originals share one translation. That exception reaches ReverseTranslate's Catch with
        ''' the map only partly filled, and because the map is no longer Nothing it is not rebuilt
        ''' later.
        ''' </summary>
        Private Sub GenerateReverseDictionary()
            Dim OrigString As String
            Dim TranslatedString As String
            Dim items As List(Of String) = GetDictionaryEntries()

            _revLangDict = New Dictionary(Of String, String)
            For i = 0 To items.Count - 1
                OrigString = items(i)
                TranslatedString = ""
                If _languageDictionary.TryGetValue(OrigString, TranslatedString) Then
                    ' Maps the translation back to its literal. For a literal that maps to itself,
                    ' both sides are the same string.
                    _revLangDict.Add(TranslatedString, OrigString)
                End If
            Next

        End Sub

#Region " Translations "

        ''' <summary>
        ''' Looks a string up after moving recognised trailing punctuation aside, then re-appends it
        ''' to the result, so one key serves several punctuated uses. For example, Done... looks up
        ''' Done and returns its translation followed by ..., and Save? looks up Save and appends ?.
        ''' Only one mark is moved, so Wait?! strips only the ! and looks up Wait?. A miss returns
        ''' the input and is recorded by DoTranslate.
        ''' </summary>
        Public Function Translate(ByVal OrigString As String) As String
            'Accuracy not Guaranteed
            'understand basic translation, if none, return original

            'move any correctly recognized ending puncutation into the proper string
            Dim EndPunctuation As String = ""
            Try
                ' The three-dot check has to come first. Otherwise the single-character case would
                ' remove only the last dot and look up a key that still ends in two dots.
                If Right(OrigString, 3) = "..." Then
                    EndPunctuation = "..."
                    OrigString = Mid(OrigString, 1, Len(OrigString) - 3)
                Else
                    Dim last As String = Right(OrigString, 1)
                    Select Case last
                        Case "?", "!", ".", ","
                            EndPunctuation = last
                            ' Cuts the last character by length. For Done. the length is 5, so Mid
                            ' from 1 for 4 characters leaves Done.
                            OrigString = Mid(OrigString, 1, Len(OrigString) - 1)
                    End Select
                End If
            Catch ex As Exception

            End Try


            Dim au As String
            Try
                ' DoTranslate throws only for a Nothing string or a table that is Nothing. The
                ' Catch then records the input itself and returns it with the punctuation
                ' re-attached, so callers always get a string back.
                au = DoTranslate(OrigString) & EndPunctuation
                Return au
            Catch ex As Exception
                _itemNotFound = True
                If _itemsNotFound Is Nothing Then
                    _itemsNotFound = New List(Of String)
                End If
                ' Recorded here only on the exception path. An ordinary miss was already recorded
                ' inside DoTranslate, so each failed call adds exactly one entry.
                _itemsNotFound.Add(OrigString)
                'something is messed up with the dictionary, exit here
                Return OrigString & EndPunctuation
            End Try


        End Function

        ''' <summary>
        ''' Variant for callers that separate punctuation themselves. OrigString is looked up
        ''' exactly as given, with no stripping, and EndPunctuation is appended to whatever comes
        ''' back, translation or original. Translate of Done with a colon yields the translation of
        ''' Done followed by the colon.
        ''' </summary>
        Public Function Translate(ByVal OrigString As String, ByVal EndPunctuation As String) As String
            'this function accepts a punctuation for addition
            Dim au As String
            Try
                ' Misses are handled the same way as in the one-argument form: DoTranslate records
                ' ordinary misses, and the Catch covers the exception cases.
                au = DoTranslate(OrigString) & EndPunctuation
                Return au
            Catch ex As Exception
                _itemNotFound = True
                If _itemsNotFound Is Nothing Then
                    _itemsNotFound = New List(Of String)
                End If
                _itemsNotFound.Add(OrigString)
                'something is messed up with the dictionary, exit here
                Return OrigString & EndPunctuation
            End Try
        End Function

        ''' <summary>
        ''' Maps displayed text back to its English literal and returns the input unchanged when
        ''' there is no reverse entry. Any exception, including a Nothing argument reaching
        ''' TryGetValue, ends in the Catch. That Catch returns the input, or the literal text Null
        ''' when the input is Nothing.
        ''' </summary>
        Public Function ReverseTranslate(ByVal TranslatedString As String) As String
            Try
                ' The reverse map is built once, lazily, and reused by every later call, even if
                ' the table has changed since.
                If _revLangDict Is Nothing Then
                    GenerateReverseDictionary()
                End If
                Dim revOrigString As String = ""
                ' Matches exactly and case-sensitively, and does no punctuation handling, so
                ' Beenden. does not match an entry for Beenden.
                If _revLangDict.TryGetValue(TranslatedString, revOrigString) Then
                    Return revOrigString
                Else
                    Return TranslatedString
                End If
            Catch ex As Exception
                If Not TranslatedString Is Nothing Then
                    Return TranslatedString
                Else
                    Return "Null"
                End If
            End Try

        End Function


        ''' <summary>
        ''' Exact lookup that reports the outcome through its return value and always sets
        ''' TranslateString: to the translation on a hit and to the input otherwise. It does no
        ''' punctuation handling and leaves _itemsNotFound alone. Unlike the Translate paths it
        ''' clears _itemNotFound on a hit. CreateDictionary relies on it to carry existing
        ''' translations into a rebuilt table.
        ''' </summary>
        Public Function TryTranslate(ByVal OrigString As String, ByRef TranslateString As String) As Boolean
            'quietter version of Translate, does not print missing items, includes error checking
            Dim TranslatedString As String = ""
            ' A table that is still Nothing counts as a miss instead of throwing. This is the path
            ' CreateDictionary takes during construction when no file could be loaded, which is
            ' why every literal then maps to itself.
            If _languageDictionary Is Nothing Then
                _itemNotFound = True
                TranslateString = OrigString
                Return False
            End If
            Try
                ' A Nothing OrigString makes TryGetValue throw. The Catch treats that as a miss
                ' and sets TranslateString to Nothing.
                If _languageDictionary.TryGetValue(OrigString, TranslatedString) Then
                    TranslateString = TranslatedString
                    _itemNotFound = False
                    Return True
                Else
                    _itemNotFound = True
                    TranslateString = OrigString
                    Return False
                End If
            Catch ex As Exception
                _itemNotFound = True
                TranslateString = OrigString
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Shared exact-match lookup behind both Translate overloads. A miss sets the flag, appends
        ''' the string to _itemsNotFound and returns the string unchanged, so callers need no
        ''' separate fallback. OrigString is declared ByRef but is not assigned here, so the
        ''' caller's variable is unaffected.
        ''' </summary>
        Private Function DoTranslate(ByRef OrigString As String) As String
            'does the work once the strings are prepped
            Dim TranslatedString As String = ""
            If _languageDictionary.TryGetValue(OrigString, TranslatedString) Then
                Return TranslatedString
            Else
                _itemNotFound = True
                If _itemsNotFound Is Nothing Then
                    _itemsNotFound = New List(Of String)
                End If
                ' Repeats are kept, so a string missed on several calls appears once per call in
                ' the export.
                _itemsNotFound.Add(OrigString)
                Return OrigString
            End If
        End Function

        ''' <summary>
        ''' Lets the user pick a text file and writes each recorded miss on its own line, in the
        ''' order and with the repeats in which they were recorded. ShowDialog returns a nullable
        ''' Boolean; a cancelled dialog gives False and a dialog closed without a result gives
        ''' Nothing, and both skip the block.
        ''' </summary>
        Public Sub WriteMissingItems()
            Dim od1 As New Microsoft.Win32.SaveFileDialog
            od1.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
            od1.FilterIndex = 1
            od1.OverwritePrompt = True

            If od1.ShowDialog Then

                'read the files
                Dim fi As New System.IO.StreamWriter(od1.FileName)
                ' The writer is opened before this check, which creates or empties the chosen
                ' file. The No Data outcome therefore still leaves an empty file at that path.
                If _itemsNotFound Is Nothing Then
                    fi.Close()
                    MsgBox("No Data")
                    Exit Sub
                End If
                For i = 0 To _itemsNotFound.Count - 1
                    fi.WriteLine(_itemsNotFound(i).ToString)
                Next
                fi.Close()
                MsgBox("Done")
            End If
        End Sub

        ''' <summary>
        ''' Exports the table as a two-column HTML table with one row per entry: the original as a
        ''' row header and the translation in a data cell. The first column heading is fixed to
        ''' English. The second heading comes from the local LangTo string, not from UserLanguage or
        ''' the file's trans definition.
        ''' </summary>
        Public Sub WriteTranslationsToHTMLFile()
            Dim od1 As New Microsoft.Win32.SaveFileDialog
            Dim LangTo As String = "Deutsch"
            od1.Filter = "HTML Files(*.html)|*.html|All Files(*.*)|*.*"
            od1.FilterIndex = 1
            od1.OverwritePrompt = True

            If od1.ShowDialog Then

                'read the files
                Dim fi As New System.IO.StreamWriter(od1.FileName)

                fi.WriteLine("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">""")
                fi.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")
                fi.WriteLine("<head>")
                fi.WriteLine("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />")
                fi.WriteLine("<title>Untitled Document</title>")
                fi.WriteLine("</head>")
                fi.WriteLine()
                fi.WriteLine("<body>")
                ' Border and padding are set as attributes so the table is readable without any
                ' stylesheet.
                fi.WriteLine("<table width=""100%"" border=""1"" cellpadding=""3"">")
                fi.WriteLine("  <tr>")
                fi.WriteLine("    <th scope=""col"">English</th>")
                fi.WriteLine("    <th scope=""col"">" & LangTo & "</th>")
                fi.WriteLine("  </tr>")

                'write items
                Dim tmp As Dictionary(Of String, String) = _languageDictionary
                ' Keys and values go into the markup unescaped, so any < or & inside a string is
                ' written as is. Each row from _writeTableRow already ends with a line break and
                ' WriteLine adds one more, leaving a blank line between rows.
                For Each item As KeyValuePair(Of String, String) In tmp
                    Dim tablerow As String = _writeTableRow(item.Key, item.Value)
                    fi.WriteLine(tablerow)
                Next

                fi.WriteLine("</table>")
                fi.WriteLine("</body>")
                fi.WriteLine("</html>")

                fi.Close()
                ' Unlike WriteTranslationsToTXTFile, this message is not passed through Translate.
                MsgBox("Done", MsgBoxStyle.Information, "Export Complete")
            End If

        End Sub

        ''' <summary>
        ''' Writes only the keys, one per line, in the table's enumeration order, with the writer's
        ''' CRLF line ends. That file is the ORIGINAL input ReadFromFile expects, which compares its
        ''' lines with the table in the same order. The table therefore has to be unchanged between
        ''' this export and the import.
        ''' </summary>
        Public Sub WriteTranslationsToTXTFile()
            Dim od1 As New Microsoft.Win32.SaveFileDialog
            od1.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
            od1.FilterIndex = 1
            od1.OverwritePrompt = True

            If od1.ShowDialog Then

                'read the files
                Dim fi As New System.IO.StreamWriter(od1.FileName)

                'write items
                Dim tmp As Dictionary(Of String, String) = _languageDictionary
                ' Values are not written, so the text file carries the English side only, even for
                ' keys that already have a translation.
                For Each item As KeyValuePair(Of String, String) In tmp
                    fi.WriteLine(item.Key)
                Next

                fi.Close()
                ' Goes through Translate, so Done is looked up in the table and recorded as
                ' missing if it is absent.
                MsgBox(Translate("Done"))
            End If

        End Sub

        ''' <summary>
        ''' Builds a new table from two text files chosen in turn: the ORIGINAL file, normally from
        ''' WriteTranslationsToTXTFile, and a TRANSLATED file holding each translation on the same
        ''' line number. It checks that both split into the same number of pieces and that the
        ''' originals start with the current keys in order, then pairs piece i of one file with
        ''' piece i of the other. Exceptions anywhere, such as a repeated original or an original
        ''' file shorter than the table, end in the error message at the bottom.
        ''' </summary>
        Public Sub ReadFromFile()
            'Read in english string from one txt file, and translated string from another and create a new dictionary out of them after confirming
            Try

                Dim od1 As New Microsoft.Win32.OpenFileDialog
                ' Each array starts with 1001 slots that are all Nothing. If a dialog is
                ' cancelled, that placeholder stays and takes part in the length check and key
                ' comparison below.
                Dim data1(1000) As String
                Dim data2(1000) As String
                Dim i As Integer
                od1.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
                od1.FilterIndex = 1
                od1.CheckFileExists = True

                od1.Title = "ORIGINAL File"
                If od1.ShowDialog Then
                    'read the files
                    data1 = My.Computer.FileSystem.ReadAllText(od1.FileName, System.Text.Encoding.GetEncoding(1252)).Split(New String() {vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    ' Both files are decoded with code page 1252 regardless of how they were
                    ' saved. Splitting on CR alone leaves the LF of each CRLF at the start of the
                    ' next piece, and empty pieces are dropped. For Done CRLF Exit CRLF the split
                    ' gives Done, LF+Exit and a lone LF. This loop removes one leading space or LF
                    ' from each piece, giving Done, Exit and an empty string, so a file ending in
                    ' a line break yields one extra empty piece.
                    For i = 0 To data1.Length - 1
                        If Mid(data1(i), 1, 1) = " " OrElse Mid(data1(i), 1, 1) = vbLf Then
                            data1(i) = Mid(data1(i), 2)
                        End If
                    Next
                End If

                od1.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
                od1.FilterIndex = 1
                od1.CheckFileExists = True
                od1.Title = "TRANSLATED File"
                If od1.ShowDialog Then
                    i = 0
                    'read the files
                    data2 = My.Computer.FileSystem.ReadAllText(od1.FileName, System.Text.Encoding.GetEncoding(1252)).Split(New String() {vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    ' The translated file gets the same split and trim, so both files need the
                    ' same line-end style for their piece counts to agree. A file with LF-only
                    ' line ends contains no CR and comes back as a single piece.
                    For i = 0 To data2.Length - 1
                        If Mid(data2(i), 1, 1) = " " OrElse Mid(data2(i), 1, 1) = vbLf Then
                            data2(i) = Mid(data2(i), 2)
                        End If
                    Next
                End If

                'test file
                If Not data1.Length = data2.Length Then
                    ' Exit Sub leaves before the table is touched, so both this check and the key
                    ' check below keep the current table intact.
                    MsgBox("Lengths do not match. Exiting")
                    Exit Sub
                End If

                'test for proper strings
                Dim tmp As Dictionary(Of String, String) = _languageDictionary
                ' Walks the current table in enumeration order and requires data1 to begin with
                ' exactly those keys. Lines beyond the table's size are not compared. An original
                ' file with fewer pieces than the table runs past the end of data1, which throws
                ' and is reported by the Catch. With Option Compare Text this comparison ignores
                ' case, although the rebuilt dictionary keys do not.
                i = 0
                For Each item As KeyValuePair(Of String, String) In tmp
                    If Not item.Key = data1(i) Then
                        MsgBox("Source does not seem to match existing dictionary. Exiting.")
                        Exit Sub
                    Else
                        i += 1
                    End If
                Next

                'create the new dictionary
                Dim tmp1 As New Dictionary(Of String, String)
                ' Every piece becomes a key, including the extra empty piece from a trailing line
                ' break, which maps to the matching piece of the translated file. Add throws on a
                ' repeated original. Because the table is swapped only after this loop finishes,
                ' such a failure leaves the old table in place.
                For i = 0 To data1.Length - 1
                    tmp1.Add(data1(i), data2(i))
                Next
                ' From here on the new table is live in memory, even if the user then cancels the
                ' save question or the file dialog. The prompt and dialog texts that follow are
                ' already looked up in this new table.
                _languageDictionary = tmp1

                'Ask about Writing to default language file
                Dim yn As MsgBoxResult = MsgBox(Translate("Save as default language") & "?", MsgBoxStyle.YesNoCancel, Translate("Conversion Complete"))

                Dim fname As String = ""
                ' Yes overwrites the file this object was loaded from, No asks for another path,
                ' and Cancel leaves without saving anything.
                If yn = MsgBoxResult.Yes Then
                    fname = _filename
                ElseIf yn = MsgBoxResult.Cancel Then
                    Exit Sub
                Else 'no
                    'write to a specific location
                    Dim od2 As New Microsoft.Win32.SaveFileDialog
                    od2.Filter = Translate("Language Dictionary Files") & "(*.xml)|*.xml|All Files(*.*)|*.*"
                    od2.FilterIndex = 1
                    od2.AddExtension = True
                    od2.ValidateNames = True
                    od2.Title = Translate("Save Dictionary")
                    ' Closing the save dialog without choosing a file also leaves without writing,
                    ' so WriteXMLData is never reached with an empty name.
                    If od2.ShowDialog() Then
                        fname = od2.FileName
                    Else
                        Exit Sub
                    End If
                End If

                'Save file
                WriteXMLData(fname)
                MsgBox(Translate("Done"))

            Catch ex As Exception
                ' These texts are not passed through Translate, unlike the prompts above, so they
                ' appear in English whatever table is loaded.
                MsgBox("Error: " & ex.Message & vbNewLine & "Conversion not completed", MsgBoxStyle.Critical, "Error Importing Files")
            End Try

        End Sub

        ''' <summary>
        ''' Returns one table row as four lines, each ending in CRLF: the first argument in a th
        ''' cell scoped to the row and the second in a td cell. For Exit and Beenden it yields a row
        ''' header Exit and a cell Beenden. Both arguments are inserted without escaping.
        ''' </summary>
        Private Function _writeTableRow(ByVal Entry1 As String, ByVal Entry2 As String) As String
            Dim TR As String = ""
            TR &= "  <tr>" & vbNewLine
            TR &= "    <th scope=""row"">" & Entry1 & "</th>" & vbNewLine
            TR &= "    <td>" & Entry2 & "</td>" & vbNewLine
            TR &= "  </tr>" & vbNewLine

            Return TR
        End Function

        ''' <summary>
        ''' Sends every key to the web translator, one request per entry, from English into the
        ''' current UI language, and shows progress in a status window. Results collect in a
        ''' separate dictionary, and the live table is replaced only if the user confirms at the
        ''' end. Confirming also overwrites the file at _filename. Requests run one after another on
        ''' the calling thread, so the run takes as long as all the round trips together.
        ''' </summary>
        Public Sub AutoTranslate()
            Dim LangData As Dictionary(Of String, String) = _languageDictionary
            Dim NewData As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim FromLang As String
            Dim ToLang As String

            ' Created without a LanguageData because only TranslateText is called on it, and that
            ' method does not use the stored object.
            Dim am As New LanguageEquivalent(Nothing)
            ' Supplies a pair such as en|de for a German UI culture, which TranslateText inserts
            ' into the request unchanged.
            Dim lm As New LanguageSettings
            Dim langPair As String

            'get the system language pair
            langPair = lm.GetSystemLanguagePair

            'setup a window
            Dim win As New windowStat(Me, True)

            Try
                'do a translation over all items
                With win
                    ' Maximum is the entry count, so one IncrementValue per item brings the bar to
                    ' its end when every entry has been processed.
                    .progressStatus.Maximum = LangData.Count
                    .ResetValue()
                    .WindowTitle = "Translating"
                    .Show()
                    Dim stop1 As Boolean = False

                    ' Uses the indexer rather than Add, so a repeated key overwrites instead of
                    ' throwing. An exception from any request, such as a network failure, leaves
                    ' the loop through the Catch below. Everything translated so far is then
                    ' discarded, because NewData is not used on that path.
                    For Each item As KeyValuePair(Of String, String) In LangData
                        FromLang = item.Key
                        ToLang = am.TranslateText(FromLang, langPair)
                        NewData(FromLang) = ToLang

                        'prevent GUI lockup
                        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New System.Action(Sub() .IncrementValue(stop1)))
                        ' Invoke at Background priority lets the dispatcher run pending work of
                        ' higher priority, such as input and rendering, before the update runs.
                        ' This keeps the window responsive while the loop runs on the same thread.
                        ' stop1 is passed to IncrementValue through the lambda's captured
                        ' variable. When it comes back True the loop ends early, and NewData then
                        ' holds only the items handled so far.
                        If stop1 Then Exit For
                    Next

                End With
            Catch ex As Exception
                ' Leaves before the save prompt, so a failed run never replaces the table or the
                ' file.
                MsgBox("Failed to translate all items!", MsgBoxStyle.Critical)
                Exit Sub
            End Try

            If Not win Is Nothing Then  'stupid close button that is still active over the task bar
                Try
                    ' An exception from Close is swallowed and the reference dropped, so the save
                    ' prompt still appears.
                    win.Close()
                Catch ex As Exception
                    win = Nothing
                End Try
            End If


            ' After an early stop, OK replaces the whole table with the partial NewData. Keys that
            ' were not reached then disappear from the table and from the saved file. Cancel keeps
            ' the current table and discards every result.
            If MsgBox(Translate("Save as default language") & "?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                _languageDictionary = NewData
                WriteXMLData(_filename)
            End If
        End Sub

        ''' <summary>
        ''' Returns a tuple for each supplied string that TryTranslate cannot find, pairing it with
        ''' whether the table holds it as a key. TryTranslate misses only when the key is absent or
        ''' the lookup throws, so for any non-null string and a loaded table the flag is False. For
        ''' Done and Foo with only Done present, the result is the single tuple Foo, False. A
        ''' Nothing element is swallowed by TryTranslate, but ContainsKey then throws out of this
        ''' method.
        ''' </summary>
        Public Function CheckItems(ByVal LangStrings() As String) As List(Of Tuple(Of String, Boolean))
            'Creates a list of the supplied string against internal dictionary:
            'If the item was translated correctly, the string is skipped
            'If the item is NOT found; the orginal string is returned along with a flag indicating if the string is in the dictionary
            'If the item returns a infailed condition, it is stored in the list

            Dim LangOut As New List(Of Tuple(Of String, Boolean))
            ' Reused as the output of every TryTranslate call; its value is never read here.
            Dim TranslatedItem As String = ""

            ' Each lookup also resets TranslationFound, so afterwards it reflects only the last
            ' string in the array.
            For x = 0 To LangStrings.Length - 1
                If Not TryTranslate(LangStrings(x), TranslatedItem) Then
                    Dim ItemTuple As New Tuple(Of String, Boolean)(LangStrings(x), _languageDictionary.ContainsKey(LangStrings(x)))
                    LangOut.Add(ItemTuple)
                End If
            Next

            Return LangOut
        End Function

        ''' <summary>
        ''' Adds specified translation to the dictionary
        ''' </summary>
        Public Sub AddTranslation(ByVal Key As String, ByVal Value As String)
            ' Add throws if the key already exists, so this only creates entries and never updates
            ' them. The entry stays in memory until WriteXMLData runs. It gets no reverse mapping,
            ' because the reverse map comes from the literal list and is not rebuilt.
            _languageDictionary.Add(Key, Value)
        End Sub
#End Region


        ''' <summary>
        ''' Provide dictionary entries for the software for translation
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>MUST BE UPATED IF ANY FIXED STRINGS ARE MODIFIED IN THE PROGRAM. LITERALS ONLY!</remarks>
        Public Function GetDictionaryEntries() As List(Of String)
            ' Returns a new list on each call, in this order. When the table is built from
            ' scratch, CreateDictionary inserts keys in this order, which then sets the order of
            ' the XML file and of the text exports. Keys must match lookups exactly: case matters,
            ' and leading spaces, as in the first two entries, are part of the key. Each literal
            ' has to appear once, since CreateDictionary adds with Add and a repeat would throw
            ' during construction.
            Dim items As New List(Of String)From {" Elements",
                                        " MB )",
                                        "2D Surfaces Only",
                                        "2D to Surfaces",
                                        "3D Motion Settings",
                                        "A log file has been written to",
                                        "About",
                                        "Action Failed",
                                        "Activate",
                                        "Activate License",
                                        "Activates a license key",
                                        "Activation Failed",
                                        "Activation Failure",
                                        "Activation was successful",
                                        "Added",
                                        "Adds Surface Mesh to Solid Mesh",
                                        "Aligns Normal Vectors",
                                        "All",
                                        "All Data",
                                        "All Files",
                                        "All loaded bodies have uncorrected faults",
                                        "All Normal Vectors of Body",
                                        "All Normal Vectors reversed",
                                        "Alpha",
                                        "An unhandled error occurred",
                                        "Anaglyph/3D Settings",
                                        "appears to be empty. Skipping",
                                        "Application Configurations",
                                        "Application data files are located at",
                                        "Application up to date",
                                        "Apply",
                                        "Apply changes and close window",
                                        "Approx Volume",
                                        "Are you sure you want to deactivate?",
                                        "Are you sure you want to discard any changes",
                                        "Are you sure you want to do this",
                                        "Attaching Offset Features",
                                        "Attempt to Autogenerate",
                                        "Attempt to load from command line failed",
                                        "Attempts to patch holes where edges are open",
                                        "Attempts to perform an automatic translation (slow)",
                                        "Auto",
                                        "Auto Generate Language File",
                                        "Auto-removing unused vertices",
                                        "Based on Local Size",
                                        "Based on Uniform Vector",
                                        "Basic Version",
                                        "Blue",
                                        "Bodies",
                                        "Bodies contain valid data for export",
                                        "Bodies were removed",
                                        "Body",
                                        "Body Type",
                                        "Bounding Box",
                                        "Bounding Box from",
                                        "Bounding box of the mesh",
                                        "Buy License Online",
                                        "by",
                                        "bytes",
                                        "bytes in",
                                        "can be purchased at",
                                        "can be removed during import in some cases. Otherwise manual removal is recommended to prevent the resultant",
                                        "Cancel",
                                        "Cancel Changes & Exit",
                                        "Cannot operate on consolidated facets. Exiting",
                                        "Center of the edge is at",
                                        "Center point for rotation",
                                        "Center point for scaling",
                                        "Centroid",
                                        "Centroid of Feature is at",
                                        "Centroid of Pierced Facet",
                                        "Centroid of the mesh",
                                        "Change Selection Mode",
                                        "Changes",
                                        "Changing to GUI-less mode",
                                        "Check for Update",
                                        "Checking for duplicate nodes",
                                        "Checking for Element Face angles outside of range",
                                        "Checking for multiple Bodies",
                                        "Checking for negative Element Volumes",
                                        "checking for local file",
                                        "Checks geometry for faults",
                                        "Children",
                                        "Clear Issue Selection",
                                        "Clear Selection",
                                        "Click: Select, Shift Click: Deselect",
                                        "Click: Select, Shift Click: Add/Remove from Selection",
                                        "Click to Calculate",
                                        "Clip",
                                        "Close",
                                        "Closest Proximity",
                                        "Closest Proximity (0.000e0) X Factor",
                                        "Closing the holes will lead to these errors being resolved. In some cases, the entire facet is attached",
                                        "Collapse Feature to Center",
                                        "Collapsed",
                                        "Collapsed Coordinates",
                                        "Collapses Edges based on their length",
                                        "Color",
                                        "Combine Planar Features",
                                        "combined",
                                        "Comma/Point Delimiting failed. Please report issue",
                                        "Command Line Input Error",
                                        "Command Prompt-Only Mode activated",
                                        "Commit Changes",
                                        "Compute from 3D",
                                        "Configuration Settings",
                                        "Configurations",
                                        "Confirm Deactivation",
                                        "Consolidated",
                                        "Consolidating Features",
                                        "Constant Value",
                                        "Constant Vector",
                                        "Contact Support",
                                        "Contacting Server",
                                        "Contacting Servers",
                                        "Continue",
                                        "Conversion Complete",
                                        "Convert Language",
                                        "Convert Long to Short Names",
                                        "Convert Short to Long Names",
                                        "Converts STP File from long to short field names (smaller files)",
                                        "Converts STP File from short to long field names (better compatibility)",
                                        "Could not read the file with the current settings. Aborting",
                                        "CPUs",
                                        "Create email message for Support",
                                        "Create New Facet",
                                        "Created",
                                        "Created one new facet",
                                        "Creates Shell Mesh from CAD Mesh",
                                        "Creating New Edges",
                                        "Creating Offset Features",
                                        "Current",
                                        "Custom Light Sources",
                                        "Custom Lighting Configuration",
                                        "CWF Export Precision",
                                        "CWF File Version",
                                        "Cycle through View Modes",
                                        "DAE Export Units",
                                        "Data checked, no issues detected",
                                        "Data entered is in an incorrect format. Make sure the edge array contains a multiple of three edge numbers, delimted by a comma",
                                        "Data sent sucessfully",
                                        "Deactivate",
                                        "Deactivates the license key",
                                        "Deactivation of this key can take up to three business days",
                                        "Decrease Edge Display Size",
                                        "Decrease Vertex Display Size",
                                        "Define Background",
                                        "Define Edge Array",
                                        "Define GDML Data",
                                        "Define Limit Angle",
                                        "Define new edge array",
                                        "Define Plane",
                                        "Define Vertex Location",
                                        "Degeneracy",
                                        "Degeneracy Check, Remove Winged Facets",
                                        "Degenerate Facets Ignored",
                                        "degenerate Features",
                                        "Delete",
                                        "Delete All Other Bodies",
                                        "Delete Body",
                                        "Delete Bodies",
                                        "Delete Facet",
                                        "Delete Vertex/Elements",
                                        "Deletes a vertex located at a given coordinate and all elements associated with that vertex",
                                        "Deletes Planar/Shell Mesh Elements",
                                        "Deletes Volumetric Mesh Elements",
                                        "Demo",
                                        "Demo Version",
                                        "Depth",
                                        "Design Version",
                                        "Detected",
                                        "Diffuse",
                                        "Direct Export converted GEO file to OUT file. No volume mesh is available",
                                        "Dischard changes and Close window",
                                        "Discussion Forum",
                                        "Display Option",
                                        "Display Statistic about the Volume Mesh",
                                        "displayed",
                                        "Distance to closest Vertex is large",
                                        "Do you wish to override the setting and export all bodies anyway (problems may occur during import of the data)",
                                        "Done",
                                        "Download Complete",
                                        "Downloading Demo File",
                                        "Due to license restrictions of the Free Edition",
                                        "Due to license restrictions of the Free Edition, the smaller Body was removed",
                                        "Due to license restrictions of the Free Edition, the smallest",
                                        "Duplicate check skipped (only 3D elements loaded)",
                                        "Duplicate facets",
                                        "Duplicate Vertices",
                                        "Dynamically Transform Selected Body",
                                        "Edge Center",
                                        "Edge is not being used and has not been marked for exclusion during export",
                                        "Edge is only attached to a single Facet",
                                        "Edges",
                                        "Edges and",
                                        "Edges for exclusion",
                                        "Edit Location",
                                        "Edit/Query Bodies & Data",
                                        "element orders",
                                        "Element Types (Quantity)",
                                        "Elements",
                                        "Elements and",
                                        "Elements: -",
                                        "Email unavailable",
                                        "Emissive",
                                        "Enable Spaceball on Startup",
                                        "Enter center of rotation",
                                        "Enter center of scaling",
                                        "Enter Split Ratio",
                                        "Error",
                                        "Error activating key",
                                        "Error Checking",
                                        "Error Checking Vertices",
                                        "Error connecting to server",
                                        "Error Creating/Reading configuration file. Please make sure you have full rights to read/write to the installation directory",
                                        "Error Detection",
                                        "Error finding suitable Facet Edge. Please report issue together with sample geometry to",
                                        "Error identifiying Edge through Look-up Table. Please report issue",
                                        "Error in data",
                                        "Error in file",
                                        "Error in STL Surface Assignment from Mesh Surfaces. Please report to",
                                        "Error in String-Compare Module. Please report... continuing with regular compare option. Reason",
                                        "Error in Volume Mesh assignment. Please report issue",
                                        "Error Loading Data. Please report",
                                        "Error Loading Vertices. Exiting",
                                        "Error Parsing Point Information",
                                        "Error Parsing Rotation Information",
                                        "Error Parsing Scale Information",
                                        "Error Parsing Value Information",
                                        "Error Parsing Vector Information",
                                        "Error sending Data File",
                                        "Error Sending data. Please email information to",
                                        "Error sending Screen Shot",
                                        "Error Submitting Request",
                                        "Error Wizard Loading",
                                        "Errors detected",
                                        "Evaluation Session is coming to an end",
                                        "Exclude Degenerate Facets",
                                        "Exit",
                                        "Exit Application",
                                        "Exiting Application",
                                        "Expand Selection",
                                        "Expand Visible Items",
                                        "Expanded",
                                        "explaining the situation",
                                        "Export",
                                        "Export aborted by user",
                                        "Export All Data",
                                        "Export Body",
                                        "Export Bodies",
                                        "Export Check bypassed",
                                        "Export Complete",
                                        "Export Error Report",
                                        "Export facets to surface mesh",
                                        "Export Format",
                                        "Export Language File to Text",
                                        "Export Language File to Text file for online conversion",
                                        "Export Report",
                                        "Export terminated",
                                        "Exports data to a common format",
                                        "Extract Facets",
                                        "Extracting Information",
                                        "Extracting Surface Data",
                                        "Extraction Failed",
                                        "Extracts CAD Surfaces from Volume Meshes",
                                        "faces",
                                        "faces & edges",
                                        "Faces through alt. importer",
                                        "Facet Normals",
                                        "Facets",
                                        "facets were removed from the original data set",
                                        "Factor",
                                        "Failed",
                                        "Failed to load 3D Mouse",
                                        "Faned Facets Split",
                                        "FE Meshes",
                                        "FE Options",
                                        "Feature is collapsed and has zero Surface Area",
                                        "Features",
                                        "Features in",
                                        "File",
                                        "File appears to contain invalid data",
                                        "File does not appear to be valid",
                                        "File does not contain Face data. Terminating Import",
                                        "File does not contain Vertex data. Terminating Import",
                                        "file from producing issues during import",
                                        "File Imported",
                                        "File Imported, 1 Error detected",
                                        "File Imported, more than",
                                        "File IO Error",
                                        "File Loaded, No Errors detected",
                                        "File Report",
                                        "Files",
                                        "Files have been created. Remember to upload the OBJ file to",
                                        "Fill Hole",
                                        "Finds close proximity non-manifold Vertices and collapses them if possible",
                                        "First degeneracy of Body",
                                        "Flatten Facets - Parallel to 1st",
                                        "Flatten Facets - To Value",
                                        "Flip Normal",
                                        "Flip Normals",
                                        "Flipped",
                                        "Flips All Normal Vectors",
                                        "Flips Normal Vectors of Selected Body",
                                        "Flood Select",
                                        "Flood Select Edges",
                                        "Flood Select Facets",
                                        "For all other queries and assistance",
                                        "For Application information visit",
                                        "For Bug reports you may use the form in this menu",
                                        "form a solid shape and will likely cause issues during import into a CAD application",
                                        "Format not supported",
                                        "Found",
                                        "Free Field",
                                        "Free floating edges like this indicate that the body does not",
                                        "Free License Limitation reached",
                                        "Free Version",
                                        "Gathering Face information",
                                        "GDML Properties",
                                        "General",
                                        "Generate email",
                                        "Generates prismatic elements from shell elements",
                                        "Global Data",
                                        "Gmsh Export Type",
                                        "Gmsh Version",
                                        "Go to download page",
                                        "Go to download page?",
                                        "Going to attempt to load. If issues arise and file is valid, please report",
                                        "Green",
                                        "Groups",
                                        "Height",
                                        "Help",
                                        "Hit Enter to Quit",
                                        "Hollowed with",
                                        "Icon Size",
                                        "If multiple edges form a hole, the missing shape can be closed through the use of the hole sewing tool",
                                        "If the automatic healing function is set under Settings>Import>Remove Degeneracies (Auto) issues like these",
                                        "Import",
                                        "Import File",
                                        "Import Text File",
                                        "Import Text files to convert to Language Dictionary",
                                        "Import/Export",
                                        "Importing Facets",
                                        "Imports data from a common format",
                                        "Imports data from a common format, Appends currently loaded data",
                                        "In",
                                        "In ",
                                        "Incorrect STL Format",
                                        "Increase Edge Display Size",
                                        "Increase Vertex Display Size",
                                        "Index",
                                        "Inflate",
                                        "Inflates Surface Mesh to create thin solid",
                                        "Inflation Complete",
                                        "Information relevant to the error(s) is located in",
                                        "Input Decimal Delimiter",
                                        "Input not understood",
                                        "Instances Exceeded/Expired",
                                        "InStep Application Version",
                                        "Internal Error",
                                        "Invalid File Name or Path",
                                        "is available",
                                        "is not supported by this application",
                                        "Isometric View",
                                        "Issues detected",
                                        "Issues may arise",
                                        "It is recommended that you first deactivate your existing key",
                                        "Item not a valid integer",
                                        "Java Applet Files generated",
                                        "Key has been used and cannot be re-used",
                                        "Key Incomplete",
                                        "Key Not Valid",
                                        "Key validation failed",
                                        "Key validation passed",
                                        "Language",
                                        "Language Dictionary Files",
                                        "Language Files",
                                        "Large File load",
                                        "Launch Facet Decimation Environment",
                                        "Launch Surface Repair",
                                        "Launch Surface Repair Tool",
                                        "Left Mouse + Shift",
                                        "License Activation Failed",
                                        "License Activation/Deactivation",
                                        "License Check Failed.  If you feel it failed in error, please send an email to",
                                        "License has expired. Reverting Settings",
                                        "License Not required",
                                        "License pre-requistes have not been met",
                                        "License provided is not a valid InStep license",
                                        "License running in a debugger. This is not allowed",
                                        "License running in a remote session. This is not allowed",
                                        "License server connection succeeded",
                                        "License successfully activated",
                                        "License successfully initialized",
                                        "License valid",
                                        "Licenses including upgrades to existing licenses",
                                        "Licensing Info",
                                        "Linearized",
                                        "Load Volume Mesh first",
                                        "Loaded",
                                        "Loading",
                                        "Loading Collada File",
                                        "Local deactivation was successful",
                                        "Local file import disabled",
                                        "Location of Vertex to delete (including any elements attached to it",
                                        "Lock",
                                        "Long Field",
                                        "Marked",
                                        "Max Point",
                                        "Max Processes",
                                        "Merge Vertices at Center",
                                        "Merge Vertices at First",
                                        "Mesh Statistics",
                                        "Min Point",
                                        "min remaining",
                                        "Missmatch in Edge Connectivity Detected. Please report issue together with geometry to",
                                        "Modified",
                                        "Modify Existing STP File",
                                        "Modify Touching Facets",
                                        "Move Selected Vertex",
                                        "Multi-Body check",
                                        "Multiple Selections",
                                        "Name",
                                        "Named Regions",
                                        "Nastran Extension",
                                        "Nastran Format",
                                        "near",
                                        "Network not available",
                                        "New Edge Number",
                                        "New Edges (comma delimited)",
                                        "new facets",
                                        "New Version available",
                                        "New Vertex",
                                        "New Vertex Location",
                                        "New Vertices (Point1,Point2)",
                                        "Next Issue Location",
                                        "n-Faced Elements. These are not suppored and will be skipped",
                                        "No data loaded",
                                        "No degenerate Features found",
                                        "No Edges collapsed",
                                        "No Elements modified",
                                        "No feature Normals flipped",
                                        "No issues detected",
                                        "No license available",
                                        "No License defined",
                                        "No license settings in Demo Mode",
                                        "No license to deactivate",
                                        "No new facets created",
                                        "No non-Linear elements found",
                                        "No Non-Manifold Vertices found",
                                        "No Planar Features detected",
                                        "No shell elements found",
                                        "No suitable mesh found",
                                        "No surface elements available. No Element data written",
                                        "No surfaces are present. Make sure you are not extracting surfaces from a mesh that contains both solid and shell elements",
                                        "No surfaces loaded",
                                        "No unused Edges found",
                                        "No update available",
                                        "No upgradable key found",
                                        "No valid bodies found",
                                        "No valid data to export. Check the valididy of the data and settings. Consult the help file for information on how to set the import/export options",
                                        "No Vertices Collapsed",
                                        "No volume elements found",
                                        "No Wing Features found",
                                        "Nodes",
                                        "Non Standard OBJ Facet encountered. Error loading facet: Data needs to be in triangular/quadrilateral form",
                                        "Non Standard OBJ Facet encountered. Error loading facet: Data needs to be in triangulated form",
                                        "None",
                                        "None Found",
                                        "Non-triangular facets",
                                        "Normal Vectors appear inconsistent",
                                        "Note that only some of the bodies are valid for export. Check settings and quality of data if necessary. Will attempt to export remaining data",
                                        "Nothing Selected",
                                        "Nothing to check",
                                        "Nudged",
                                        "Nudged 1 Vertex due to an error with the facet",
                                        "Number of prism layers",
                                        "Numerics",
                                        "OBJ Export Format",
                                        "OBJ Export Units",
                                        "OBJ Import Units",
                                        "occurances. Compression of",
                                        "occurances. De-Compression of",
                                        "of",
                                        "Off",
                                        "Offsetting Vertices",
                                        "Offsets the locations of shell elements in the Volume-Mesh by a value along their normal direction",
                                        "OK",
                                        "Ok to report",
                                        "Ok, some other time then",
                                        "Once you deactivate, the request will be reviewed and the license key released for re-use",
                                        "Once you deactivate, you'll need to register for another license to use on this computer",
                                        "Online Help",
                                        "Online help is located at",
                                        "only by means of a single edge. In these cases the facet should be removed in order to allow the remaining body to be closed",
                                        "Only the Largest or Largest Body that fit in this size was retained (if there were multiple",
                                        "Only valid bodies are exported under the current settings",
                                        "Opacity",
                                        "Open",
                                        "Open Edges",
                                        "Open File Location",
                                        "Open Language File",
                                        "Open Step File",
                                        "Opens an existing file",
                                        "Operation Failed",
                                        "or that the attached facet is invalid and should be removed. Check if the region shows signs of this scenario",
                                        "Overattached Edge",
                                        "Overused Edges",
                                        "Parsing Data",
                                        "Partial Data Export",
                                        "Permission to save data was denied which will prevent the application from executing correctly",
                                        "Pierced Facet",
                                        "Pierced Facets",
                                        "Pierced Facets checking",
                                        "Pinch Point detected. Hole closure tool cannot heal these items",
                                        "Planar Features already consolidated",
                                        "Please check input and report issue if problem persists",
                                        "Please check your input and if necessary contact",
                                        "Please check License Key entered. There do no appear to be sufficient characters present",
                                        "Please check source file for issues",
                                        "Please contact",
                                        "Please contact Support with concerns",
                                        "Please enter angles (around x,y,z axis) by which to rotate body [degrees]",
                                        "Please enter center of rotation [default=center of body]",
                                        "Please enter center of scaling [default=center of body]",
                                        "Please enter Plane Normal",
                                        "Please enter Point in Plane",
                                        "Please enter scale (x,y,z or uniform scale) by which to modify body",
                                        "Please enter VECTOR by which to move body",
                                        "Please enter vector by which to move vertex",
                                        "Please enter your email to be added to the newsletter distribution",
                                        "Please keep in mind that if you require immediate support you should email us at",
                                        "Please import data first",
                                        "Please install a new license key",
                                        "Please load a geometry file first",
                                        "Please load a geometry first",
                                        "Please load a volume mesh first",
                                        "Please load data first",
                                        "Please load geometry first",
                                        "Please load Volume Mesh first",
                                        "Please manually submit a request",
                                        "Please provide the file to support in order to get the issue resolved",
                                        "Please provide the following",
                                        "Please report",
                                        "Please report to",
                                        "Please re-run with correct privileges. Exiting",
                                        "Please restart the application",
                                        "Please select a body to scale first",
                                        "Please select a body to translate first",
                                        "Please upgrade your license to use this feature",
                                        "Please use the Help menu for support",
                                        "Prevent Crossing",
                                        "Previous Issue Location",
                                        "Prism Layer generation",
                                        "Prism Layer thickness",
                                        "Problematic Edge",
                                        "Problematic Facet",
                                        "Problematic Feature",
                                        "Processed",
                                        "Processing",
                                        "Purchase License at InStep webpage",
                                        "Range of vertex index is incorrect",
                                        "Read",
                                        "Reading Data",
                                        "Reading GEO file",
                                        "Red",
                                        "Redo Last Change",
                                        "Reloading Data",
                                        "Remote Session Detected. Activation Failed",
                                        "Remote Session Licensed. Activation Successful",
                                        "Remove",
                                        "Remove Overlapping Facets",
                                        "Removed",
                                        "Removed Duplicate",
                                        "Removes Unused Volume Mesh Vertices",
                                        "Reorders the Volmetric Elements and Vertices to remove unused indices",
                                        "Replace Edge",
                                        "Replace Vertex",
                                        "Replace Vertices",
                                        "Report an Issue",
                                        "Report and Issue",
                                        "Representation",
                                        "Request submitted",
                                        "reversed",
                                        "Rotate",
                                        "Rotate Selected Body",
                                        "Rotates All Volume Meshes",
                                        "Rotation Angles to apply to all volume meshes [Degrees]",
                                        "Round Values to (Decimals)",
                                        "Round Values to (Decimals) :",
                                        "Running as 32-Bit Version",
                                        "Running as 64-Bit Version",
                                        "Runtime for Trial License has expired",
                                        "Save",
                                        "Save as default language",
                                        "Save Dictionary",
                                        "Save Pressure Data",
                                        "Save Step File",
                                        "Save the current view as an image",
                                        "Save to file",
                                        "Saved File to",
                                        "Saves the data to a file",
                                        "Scale",
                                        "Scale Factor to apply to all volume meshes",
                                        "Scale Selected Body",
                                        "Scaled Body",
                                        "Scales All Volume Meshes",
                                        "seconds",
                                        "See status message for details",
                                        "Select All Issues",
                                        "Select Application Language",
                                        "Select item on left to see details",
                                        "Select Language File (XML)",
                                        "Select the Language File to use for the application",
                                        "Selection",
                                        "Sensitivity Factor, Mouse",
                                        "Sensitivity Factor, Mouse Roller",
                                        "Sensitivity Factor, Mouse X",
                                        "Sensitivity Factor, Mouse Y",
                                        "Sensitivity Factor, Mouse Z",
                                        "Sensitivity Factor, Spaceball",
                                        "Sensitivity Factor, Spaceball Rx",
                                        "Sensitivity Factor, Spaceball Ry",
                                        "Sensitivity Factor, Spaceball Rz",
                                        "Sensitivity Factor, Spaceball Tx",
                                        "Sensitivity Factor, Spaceball Ty",
                                        "Sensitivity Factor, Spaceball Tz",
                                        "Server response is slow. Continue anyway (might fail/hang)",
                                        "Session time has expired",
                                        "Set Application Configurations",
                                        "Setting Configuration Defaults",
                                        "Settings",
                                        "Shading Model",
                                        "shell elements",
                                        "Short Field",
                                        "Show",
                                        "Show All",
                                        "Show All Bodies",
                                        "Show Selection Only",
                                        "Show/Hide Triad",
                                        "Show Only Selectable Items",
                                        "Shrink Selection",
                                        "Shrunk",
                                        "Size",
                                        "Slow connection",
                                        "Smallest attached Edge Factor",
                                        "Smallest attached Surface Factor",
                                        "Smallest Edge",
                                        "Smallest Edge (0.000e0) X Factor",
                                        "Some facets not checked due to overused edges",
                                        "Sorting Face Data",
                                        "Specular",
                                        "Specular Power",
                                        "Split",
                                        "Split Edge",
                                        "Split Edge by Parameter",
                                        "Status updates are minimal for this operation, please monitor the application's performance (Ctrl+Shift+Esc) to determine if it is still runnning",
                                        "Stepwise Export to Patran Format",
                                        "STL Export",
                                        "STL Export Units",
                                        "STL file header has incorrect information. Attempt to load file anyway? Errors may occur",
                                        "STL Import Units",
                                        "STP Export Units",
                                        "Suppress All Other Bodies",
                                        "Suppress Body",
                                        "Suppress Bodies",
                                        "Surface Area",
                                        "Surface Mesh",
                                        "surfaces",
                                        "surfaces only",
                                        "Switch Edges",
                                        "Switch to Demo mode",
                                        "System.Windows.Controls.Grid",
                                        "Thank you for purchasing a license for InStep",
                                        "Thank you for submitting a report",
                                        "The application appears to be in an invalid state. Please uninstall and re-install the application using the original installer from",
                                        "The application is unable to connect with the remote server. Please check that an internet connection is available and that there is no firewall, antivirus or similar application blocking the connection",
                                        "The application will now shut down",
                                        "The application will now shut down so that you can run it in Command Prompt mode",
                                        "The application will shut down in 5 minutes",
                                        "The center point of the edge is at",
                                        "The center point of the edge is at:",
                                        "The Centroid of the pierced facet is at",
                                        "The Command Prompt-Only version will disable the Graphical Interface",
                                        "The following elements still have issues",
                                        "The license duration has been exceeded. Please restart the application",
                                        "The license duration has been exceeded",
                                        "The license has expired. Please install a new license key",
                                        "The license has expired",
                                        "The location of the issue is at",
                                        "The location of the issue is at:",
                                        "The number of instances has exceeded the license limitation",
                                        "The supplied hex value is either empty or in an incorrect format. Use the following format: 00000000",
                                        "This edge has zero length and the vertices that form it should have been collapsed",
                                        "This edge is shared by more than two Facets",
                                        "This Facet is being intersected by another facet",
                                        "This function requires a CAD mesh to be loaded",
                                        "This function requires a file to be loaded",
                                        "This function requires a finite element mesh to be loaded",
                                        "This indicates that the edge either merges two bodies together",
                                        "This operation cannot make use of consolidated features",
                                        "This operation requires a surface mesh to be loaded",
                                        "to",
                                        "to activate your license",
                                        "to purchase more features of InStep",
                                        "Toggle between Orthographic and Perspective View",
                                        "Toggle between Transparent and Opaque Facets",
                                        "Toggle Selection of Edges",
                                        "Toggle Selection of Facets",
                                        "Toggle Selection of Vertices",
                                        "ToolBox",
                                        "Tools",
                                        "Total Thickness",
                                        "Translate",
                                        "Translate Selected Body",
                                        "Translated Body",
                                        "Translates All Volume Meshes",
                                        "Translation Vector to apply to all volume meshes",
                                        "Unable to contact Server. Please try again",
                                        "Unable to get demo files from web",
                                        "Unable to open email editor",
                                        "Unable to parse data",
                                        "unable to reach server",
                                        "Unable to submit request",
                                        "Unattached Edge",
                                        "Unchanged",
                                        "Undo Last Change",
                                        "Unexpected Vertex Order encountered, please report to",
                                        "unique Errors detected (only first",
                                        "Units",
                                        "Unknown/Unhandled Error. Please report",
                                        "Unknown/Unhandled Error",
                                        "Unknown File Extension found. Please enter valid file extensions only",
                                        "Unknown File Type, File NOT processed",
                                        "Unknown unit format detected in DAE file. Scaling may not be correct",
                                        "Unused Edge",
                                        "Unused Edges",
                                        "unused vertices",
                                        "Use Free Version",
                                        "Use Large File Converter",
                                        "Use triangulated facets if issues are present",
                                        "User aborted import",
                                        "Using",
                                        "Using WRML Option",
                                        "Valid Data",
                                        "Value",
                                        "Verify that there are no issues in the underlying geometry",
                                        "Version",
                                        "Vertex Data is corrupt",
                                        "Vertices",
                                        "Vertices and",
                                        "Vertices due to facet errors",
                                        "Vertices: -",
                                        "Video Tutorials",
                                        "View",
                                        "View onto Back",
                                        "View onto Bottom",
                                        "View onto Front",
                                        "View onto Left Side",
                                        "View onto Right Side",
                                        "View onto Top",
                                        "Volume Mesh Midside Nodes",
                                        "Volume Mesh rotated by",
                                        "Volume Mesh Rotation",
                                        "Volume Mesh scaled by factor",
                                        "Volume Mesh Scaling",
                                        "Volume Mesh translated by",
                                        "Volume Mesh Translation",
                                        "volumetric elements",
                                        "Warning, the file you are about to load is very large and may crash the application if insufficient memory is available",
                                        "we encourage you to contact us at",
                                        "We will contact you once resolved or if we require additional information",
                                        "Width",
                                        "Wing Features",
                                        "Work Units",
                                        "Write as array",
                                        "Writing",
                                        "Writing Bodies",
                                        "Writing Body",
                                        "Writing Edges",
                                        "Writing Facets",
                                        "Writing OUT File",
                                        "Writing Vertices",
                                        "written",
                                        "Wrote",
                                        "Wrote 1 Body",
                                        "You are using InStep in Demo mode. File importing is disabled. To learn more about available licenses, please go to",
                                        "You are using InStep with the Design license. To learn more about upgrading to a license that can handle meshes, please go to",
                                        "You are using InStep with the FE License",
                                        "You are using the Basic Version of Instep. If you would like to unlock more features please consider buying an upgrade license at",
                                        "You are using the Free Version of InStep. You are limited to one body and 3000 features. Please go to",
                                        "You need to deactivate before you can use your license on another machine",
                                        "Zero Length Edge",
                                        "Zero Length Edges"}
            ' An entry ending in a mark that Translate strips, such as Go to download page?, is
            ' reached only through TryTranslate or the two-argument Translate. The one-argument
            ' form looks it up without the mark. One entry is the text a Grid gives from ToString,
            ' so Equivalent calls on a control whose content or tooltip is a Grid find a key
            ' instead of recording a miss. This list also bounds ReverseTranslate, whose map is
            ' built from it.
            Return items
        End Function

        ''' <summary>
        ''' Builds a table whose keys are exactly the literal list. Each value comes from the
        ''' current table through TryTranslate when the key is found, and is the literal itself
        ''' otherwise. Keys in the current table that are not in the list are dropped. Because every
        ''' lookup goes through TryTranslate, TranslationFound afterwards reflects only the last
        ''' literal in the list.
        ''' </summary>
        Private Function CreateDictionary() As Dictionary(Of String, String)
            Dim Items As List(Of String) = New List(Of String)(GetDictionaryEntries())
            Dim LangDict As New Dictionary(Of String, String)
            Dim Translation As String = ""
            For i = 0 To Items.Count - 1
                ' TryTranslate never throws here; even a table that is still Nothing just reports
                ' a miss.
                If TryTranslate(Items(i), Translation) Then
                    LangDict.Add(Items(i), Translation)
                Else
                    ' A literal mapped to itself is displayed unchanged, and the saved file lists
                    ' it with identical original and translated text.
                    LangDict.Add(Items(i), Items(i))
                End If
            Next
            Return LangDict
        End Function

    End Class

#Region " Settings "
    ''' <summary>
    ''' Connection class to LanguageData
    ''' </summary>
    ''' <remarks>Provides the language settings of the system</remarks>
    Public Class LanguageSettings
        ''' <summary>
        ''' Returns the first word of the UI culture's English name; for example, German (Germany)
        ''' gives German. Any exception gives an empty string. Split always returns at least one
        ''' element for a non-null string, so the Else branch is not reached for an ordinary culture
        ''' name.
        ''' </summary>
        Public Function GetSystemLanguage() As String
            Dim str As String
            Try
                Dim tmp = Globalization.CultureInfo.CurrentUICulture.EnglishName
                Dim tmp1 As String() = tmp.Split(New Char() {" "c})
                If tmp1.Length > 0 Then
                    str = tmp1(0)
                Else
                    str = ""
                End If
            Catch ex As Exception
                str = ""
            End Try

            Return str
        End Function

        ''' <summary>
        ''' Same steps as GetSystemLanguage but on DisplayName, the culture name as localized by the
        ''' runtime. The word returned therefore depends on the runtime's display language rather
        ''' than always being English.
        ''' </summary>
        Public Function GetSystemNativeLang() As String
            Dim str As String
            Try
                Dim tmp = Globalization.CultureInfo.CurrentUICulture.DisplayName
                Dim tmp1 As String() = tmp.Split(New Char() {" "c})
                If tmp1.Length > 0 Then
                    str = tmp1(0)
                Else
                    str = ""
                End If
            Catch ex As Exception
                str = ""
            End Try

            Return str
        End Function

        ''' <summary>
        ''' Builds a source|target pair with English fixed as the source and the language part of
        ''' the UI culture name as the target: de-DE gives en|de. A culture whose name is empty,
        ''' such as the invariant culture, gives en| with nothing after the bar.
        ''' </summary>
        Public Function GetSystemLanguagePair() As String
            Dim str As String
            Try
                Dim tmp = Globalization.CultureInfo.CurrentUICulture.Name
                Dim tmp1 As String() = tmp.Split(New Char() {"-"c})
                If tmp1.Length > 0 Then
                    ' The bar separator is the form TranslateText passes on in its request without
                    ' escaping.
                    str = "en" & "|" & tmp1(0)
                Else
                    str = ""
                End If
            Catch ex As Exception
                str = ""
            End Try

            Return str
        End Function
    End Class

    ''' <summary>
    ''' Converts standard controls into their language equivalents using Web-based converter
    ''' </summary>
    ''' <remarks></remarks>
    Public Class LanguageEquivalent
        ''' <summary>
        ''' Every Equivalent overload reads this, so it must be set before any of them is called. It
        ''' is Nothing only for instances used solely for TranslateText, as in AutoTranslate.
        ''' </summary>
        Private _lang As LanguageData

        ''' <summary>
        ''' Controls passed to Equivalent are reference types, so each overload changes the caller's
        ''' control in place and returns that same instance. The ByRef parameters do not change
        ''' this.
        ''' </summary>
        Public Sub New(ByRef LanguageObject As LanguageData)
            _lang = LanguageObject
        End Sub

        ''' <summary>
        ''' Translates the header and tooltip through Translate, so trailing punctuation is kept and
        ''' misses are recorded. A header or tooltip that is not a string, such as a panel, is
        ''' replaced by the translated text of its ToString. Empty or missing ones are left alone.
        ''' </summary>
        Public Function Equivalent(ByRef MnuItem As MenuItem) As MenuItem
            Dim Men As MenuItem = MnuItem
            If Not Men.Header Is Nothing AndAlso Not Men.Header.ToString = "" Then
                Men.Header = _lang.Translate(Men.Header.ToString)
            End If

            If Not Men.ToolTip Is Nothing AndAlso Not Men.ToolTip.ToString = "" Then
                Men.ToolTip = _lang.Translate(Men.ToolTip.ToString)
            End If

            Return Men
        End Function

        ''' <summary>
        ''' Image content is recognized by its full type name and left in place. Any other content
        ''' is replaced by the translated text of its ToString, so text nested inside composite
        ''' content is not translated piece by piece.
        ''' </summary>
        Public Function Equivalent(ByRef Btn As Button) As Button
            Dim btn1 As Button = Btn
            If Not btn1.Content.GetType.ToString = "System.Windows.Controls.Image" Then
                If Not btn1.Content Is Nothing AndAlso Not btn1.Content.ToString = "" Then
                    btn1.Content = _lang.Translate(btn1.Content.ToString)
                End If
            End If

            If Not btn1.ToolTip Is Nothing AndAlso Not btn1.ToolTip.ToString = "" Then
                btn1.ToolTip = _lang.Translate(btn1.ToolTip.ToString)
            End If

            Return btn1
        End Function

        ''' <summary>
        ''' Same rules as the other overloads: non-empty content and tooltip are passed through
        ''' Translate, and non-string values become strings.
        ''' </summary>
        Public Function Equivalent(ByRef Lbl As Label) As Label
            Dim Lbl1 As Label = Lbl

            If Not Lbl1.Content Is Nothing AndAlso Not Lbl1.Content.ToString = "" Then
                Lbl1.Content = _lang.Translate(Lbl1.Content.ToString)
            End If

            If Not Lbl1.ToolTip Is Nothing AndAlso Not Lbl1.ToolTip.ToString = "" Then
                Lbl1.ToolTip = _lang.Translate(Lbl1.ToolTip.ToString)
            End If

            Return Lbl1
        End Function

        ''' <summary>
        ''' Whatever text the box holds when this runs is looked up, and a miss records that text in
        ''' the missing-items list.
        ''' </summary>
        Public Function Equivalent(ByRef TxtBox As TextBox) As TextBox
            Dim Txtbox1 As TextBox = TxtBox

            If Not Txtbox1.Text Is Nothing AndAlso Not Txtbox1.Text.ToString = "" Then
                Txtbox1.Text = _lang.Translate(Txtbox1.Text.ToString)
            End If

            If Not Txtbox1.ToolTip Is Nothing AndAlso Not Txtbox1.ToolTip.ToString = "" Then
                Txtbox1.ToolTip = _lang.Translate(Txtbox1.ToolTip.ToString)
            End If

            Return Txtbox1
        End Function

        ''' <summary>
        ''' Setting Text replaces any inline content of the block with the single translated string.
        ''' </summary>
        Public Function Equivalent(ByRef TxtBlock As TextBlock) As TextBlock
            Dim Txtblock1 As TextBlock = TxtBlock

            If Not Txtblock1.Text Is Nothing AndAlso Not Txtblock1.Text.ToString = "" Then
                Txtblock1.Text = _lang.Translate(Txtblock1.Text.ToString)
            End If

            If Not Txtblock1.ToolTip Is Nothing AndAlso Not Txtblock1.ToolTip.ToString = "" Then
                Txtblock1.ToolTip = _lang.Translate(Txtblock1.ToolTip.ToString)
            End If

            Return Txtblock1
        End Function

        ''' <summary>
        ''' Content and tooltip follow the same rules as for buttons, without the image check.
        ''' </summary>
        Public Function Equivalent(ByRef ChkBox As CheckBox) As CheckBox
            Dim ChkBox1 As CheckBox = ChkBox

            If Not ChkBox1.Content Is Nothing AndAlso Not ChkBox1.Content.ToString = "" Then
                ChkBox1.Content = _lang.Translate(ChkBox1.Content.ToString)
            End If

            If Not ChkBox1.ToolTip Is Nothing AndAlso Not ChkBox1.ToolTip.ToString = "" Then
                ChkBox1.ToolTip = _lang.Translate(ChkBox1.ToolTip.ToString)
            End If

            Return ChkBox1
        End Function

        ''' <summary>
        ''' Same handling as for check boxes. A radio button's content that is not a string becomes
        ''' the translated text of its ToString.
        ''' </summary>
        Public Function Equivalent(ByRef RadBox As RadioButton) As RadioButton
            Dim RadBox1 As RadioButton = RadBox

            If Not RadBox1.Content Is Nothing AndAlso Not RadBox1.Content.ToString = "" Then
                RadBox1.Content = _lang.Translate(RadBox1.Content.ToString)
            End If

            If Not RadBox1.ToolTip Is Nothing AndAlso Not RadBox1.ToolTip.ToString = "" Then
                RadBox1.ToolTip = _lang.Translate(RadBox1.ToolTip.ToString)
            End If

            Return RadBox1
        End Function

        ''' <summary>
        ''' The header is handled like a menu header. The expander's body is not touched and needs
        ''' its own calls.
        ''' </summary>
        Public Function Equivalent(ByRef Expndr As Expander) As Expander
            Dim Exp1 As Expander = Expndr

            If Not Exp1.Header Is Nothing AndAlso Not Exp1.Header.ToString = "" Then
                Exp1.Header = _lang.Translate(Exp1.Header.ToString)
            End If

            If Not Exp1.ToolTip Is Nothing AndAlso Not Exp1.ToolTip.ToString = "" Then
                Exp1.ToolTip = _lang.Translate(Exp1.ToolTip.ToString)
            End If

            Return Exp1
        End Function

        ''' <summary>
        ''' Only the title is translated. The window's contents need their own Equivalent calls.
        ''' </summary>
        Public Function Equivalent(ByRef Wnd As Window) As Window
            Dim Wnd1 As Window = Wnd

            If Not Wnd1.Title Is Nothing AndAlso Not Wnd1.Title.ToString = "" Then
                Wnd1.Title = _lang.Translate(Wnd1.Title.ToString)
            End If

            Return Wnd1
        End Function

        ''' <summary>
        ''' Requests a translation page for the text and language pair, then cuts the translation
        ''' out of the returned page. Exceptions from the download are not caught here and reach the
        ''' caller; AutoTranslate handles them by abandoning the run.
        ''' </summary>
        Public Function TranslateText(ByVal input As String, ByVal languagePair As String) As String
            ' The input is percent-escaped, with Nothing treated as empty, while the language pair
            ' is inserted exactly as given.
            Dim url As String = String.Format("http://www.google.com/translate_t?hl=en&ie=UTF8&text={0}&langpair={1}", Uri.EscapeDataString(If(input, "")), languagePair)
            ' The response is decoded as Windows-1252, whatever encoding the page actually uses.
            Dim result As String = New System.Net.WebClient() With {.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")}.DownloadString(url)
            Try
                ' The value is taken from between the marker TRANSLATED_TEXT= and the next
                ' semicolon, skipping one character at each end. For a page containing
                ' TRANSLATED_TEXT='Hallo'; with the marker at position p, indexLower is p+16+1,
                ' which is the H. The semicolon is at p+23, so indexUpper is p+22 and Substring
                ' takes 5 characters, Hallo.
                Dim indexLower As Integer = result.IndexOf("TRANSLATED_TEXT=") + Len("TRANSLATED_TEXT=") + 1
                Dim indexUpper As Integer = result.IndexOf(";", indexLower) - 1
                ' When no semicolon follows, IndexOf returns -1 and indexUpper becomes -2, which
                ' fails the comparison, so the original input is returned. An exception from the
                ' search or from Substring is swallowed and leaves result as the whole downloaded
                ' page.
                If Not indexUpper = 0 AndAlso Not indexLower = 0 AndAlso indexUpper > indexLower Then
                    result = result.Substring(indexLower, indexUpper - indexLower)
                Else
                    result = input
                End If
            Catch ex As Exception

            End Try

            ' Returns the extracted text, the input, or the downloaded page, depending on which
            ' path above was taken.
            Return result
        End Function


    End Class
#End Region


End Module
