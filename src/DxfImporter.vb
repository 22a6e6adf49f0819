' Converts a DXF text drawing into the program's Entity objects and LayerManager layers.
' ImportFromDxf reads the file once into a flat list of (group code, value) pairs and builds a map
' from each SECTION name to its index range. It then runs the scanners in a fixed order: text
' styles and layers from TABLES, block definitions from BLOCKS, and drawing entities from
' ENTITIES, each walking only its own range. FindEntityEndIndex delimits each entity record, and
' CreateEntity hands it to a per-type Create* builder that reads group codes, resolves color, line
' type and weight, and attaches the entity to a layer. INSERT and block-backed DIMENSION records
' clone stored block entities, and TransformEntity or OffsetEntity move those clones into place.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' The import methods are Shared and keep their working state in locals and parameters. A call
''' shares nothing with another call except the LayerManager passed in and the read-only font map
''' and regexes.
''' </summary>
Public Class DxfImporter

    ''' <summary>
    ''' DXF dosyasını okuyup entity'leri oluşturur.
    '''   - Dosya tek geçişte (kod, değer) çiftlerine okunur
    '''   - C1: IndexSections ile bölümler bir kez indekslenir, her Extract* yalnızca kendi aralığını tarar
    ''' </summary>
    ''' <param name="filePath">DXF dosyası yolu</param>
    ''' <param name="layerManager">Layer manager (yeni layer'lar eklemek için)</param>
    ''' <returns>Entity listesi</returns>
    Public Shared Function ImportFromDxf(ByVal filePath As String, ByVal layerManager As LayerManager) As List(Of Entity)
        ' Dosya var mı kontrol et
        If Not File.Exists(filePath) Then
            ' Raised before the Try block, so a missing path reaches the caller as a plain
            ' FileNotFoundException instead of the wrapped generic exception used for other
            ' failures.
            Throw New FileNotFoundException("DXF dosyası bulunamadı: " & filePath)
        End If

        ' Everything from decoding to entity creation runs inside this Try, so any failure other
        ' than FileNotFoundException leaves as one wrapped exception with the cause kept as
        ' InnerException.
        Try
            ' Encoding provider'ı register et (CP1254 için)
            Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

            ' Dosyayı UTF-8 veya CP1254'te decode et
            Dim dxfPairs As List(Of DxfPair)
            Dim utf8strict As Encoding = Nothing

            ' The strict encoder throws DecoderFallbackException at the first invalid byte
            ' sequence. The partly filled list is then discarded and the whole file is read again
            ' as Windows code page 1254. GetEncoding(1254) can resolve that page only because the
            ' code-pages provider was registered just above.
            Try
                ' Katı UTF-8 (BOM yok, hata atar) - stream-based okuma
                utf8strict = New UTF8Encoding(False, True)
                dxfPairs = ReadDxfPairsStream(filePath, utf8strict)
            Catch ex As DecoderFallbackException
                ' CP1254'e geri dön (eski DXF'ler, Türkçe Windows)
                dxfPairs = ReadDxfPairsStream(filePath, Encoding.GetEncoding(1254))
            End Try

            ' Both decode attempts return an empty list for a zero-length file or one with no
            ' integer code lines; that case is turned into an exception here.
            If dxfPairs Is Nothing OrElse dxfPairs.Count = 0 Then
                Throw New Exception("DXF dosyası boş veya okunabilir çift içermiyor")
            End If

            ' C1: Bölüm indeksi — tek O(N) geçişte tüm SECTION bloklarını bul
            Dim sectionIndex As Dictionary(Of String, SectionRange) = IndexSections(dxfPairs)

            ' Bölüm sırası: Text Styles → Layers → Blocks → Entities
            Dim textStyles As Dictionary(Of String, String) = ExtractTextStylesFromRange(dxfPairs, sectionIndex)
            ' Layers are registered before any entity is built, so GetOrCreateLayer finds the
            ' table's colors and line types instead of adding black defaults. Text styles are read
            ' first for the same reason, because block and entity text looks fonts up by style
            ' name.
            ExtractLayersFromRange(dxfPairs, sectionIndex, layerManager)
            ' Blocks must be complete before ENTITIES is scanned, because CreateInsert and
            ' CreateDimensionFallback only clone definitions already present in blockDefs.
            Dim blockDefs As Dictionary(Of String, List(Of Entity)) = ExtractBlocksFromRange(dxfPairs, sectionIndex, layerManager, textStyles)
            ' Each scanner receives the same pair list and section map, so the file is never
            ' reread after decoding.
            Dim entities As List(Of Entity) = ExtractEntitiesFromRange(dxfPairs, sectionIndex, layerManager, textStyles, blockDefs)

            ' dxfPairs'i serbest bırak - artık gerekli değil
            dxfPairs = Nothing

            ' An empty result after a successful parse is also treated as an error. It is caught
            ' below and rethrown wrapped, so the caller sees the generic read-error message with
            ' this text appended.
            If entities Is Nothing OrElse entities.Count = 0 Then
                Throw New Exception("DXF dosyasında okunabilir entity bulunamadı")
            End If

            ' Layer'ları alfabetik sırala ve "0" layer'ını aktif yap
            If layerManager IsNot Nothing Then
                ' Sorting happens after every layer, including those created on demand by
                ' entities, has been added, so the final order covers them all.
                layerManager.SortLayersByName()

                ' "0" layer'ını aktif yap
                Dim layer0 As Layer = layerManager.GetLayerByName("0")
                ' Layer "0" is made current only when it exists; a file without it leaves the
                ' manager's current layer unchanged.
                If layer0 IsNot Nothing Then
                    layerManager.SetCurrentLayer("0")
                End If
            End If

            Return entities

        Catch ex As FileNotFoundException
            ' Rethrows a FileNotFoundException raised inside the Try, for example when the file
            ' disappears between the existence check and the open.
            Throw
        Catch ex As Exception
            ' Every other failure, including the two "empty" exceptions above, is wrapped with the
            ' read-error prefix; the original exception stays available as InnerException.
            Throw New Exception("DXF dosyası okunurken hata oluştu: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' İlerleme bildirimi olayı
    ''' </summary>
    ''' <param name="percent">İlerleme yüzdesi (0-100)</param>
    ''' <param name="message">Progress mesajı (örn: "Entity'ler işleniyor: 5000 / 50000")</param>
    Public Shared Event ProgressChanged(ByVal percent As Integer, ByVal message As String)

    ''' <summary>
    ''' Çizgi kalınlığı (lineweight) modu
    ''' true (default): Layer'daki ayara göre (ByLayer - AutoCAD default)
    ''' false: Per-entity çizgi kalınlığı (DXF dosyasındaki kalınlık, varsa)
    ''' </summary>
    Public Property LineWeightIsByLayer As Boolean = True

    ''' <summary>
    ''' (kod, değer) çifti için hafif struct
    ''' </summary>
    Private Structure DxfPair
        ''' <summary>
        ''' Group code parsed from the code line with invariant culture; lines that are not integers
        ''' never become a pair.
        ''' </summary>
        Public Code As Integer
        ''' <summary>
        ''' Value line with leading and trailing whitespace removed by Trim, so text content loses
        ''' its edge spaces too.
        ''' </summary>
        Public Value As String
    End Structure

    ''' <summary>Bölüm indeksi için yapı (C1)</summary>
    Private Structure SectionRange
        ''' <summary>
        ''' Index of the first pair after the section's name pair, i.e. two past the SECTION marker.
        ''' </summary>
        Public StartIndex As Integer
        ''' <summary>
        ''' Index of the ENDSEC pair itself, used as an exclusive upper bound by every scanner.
        ''' </summary>
        Public EndIndex As Integer
    End Structure

    ''' <summary>
    ''' Pair-reader: yalnızca (kod, değer) parse et, lookahead yok
    ''' </summary>
    Private Shared Function ReadDxfPairsStream(ByVal filePath As String, ByVal enc As Encoding) As List(Of DxfPair)
        ' Dynamic capacity estimate from file size for FileStream
        Dim filesize As Long = 1024L
        ' The file length only sizes the list. If FileInfo fails, a 1024 fallback keeps the read
        ' going; the open below then raises the real error.
        Try
            Dim fi As New FileInfo(filePath)
            ' Example: a 1,400,000-byte file gives 100,000 here and 50,000 list slots below.
            filesize = Math.Max(16L, fi.Length \ 14)
        Catch
            filesize = 1024L
        End Try

        ' Halving the estimate and clamping to Integer.MaxValue keeps CInt from overflowing on
        ' very large files; the result is never below 64.
        Dim effectiveCapacity As Integer = CInt(Math.Min(filesize \ 2, Integer.MaxValue))
        Dim result As New List(Of DxfPair)(Math.Max(64, effectiveCapacity))

        ' FileStream + StreamReader(Stream), 64 KB buffer; decode işlemini StreamReader yapıyor
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 65536)
            ' Passing True for BOM detection lets a byte-order mark override the encoding
            ' argument. A UTF-8 BOM file is then decoded as UTF-8 even on the 1254 retry.
            Using sr As New StreamReader(fs, enc, True, 65536)
                ' Lines are consumed strictly two at a time, so the code/value alternation depends
                ' on every pair occupying exactly two lines.
                Do While Not sr.EndOfStream
                    Dim codeLine As String = sr.ReadLine()
                    ' A trailing code line without its value line, or an odd final line, ends the
                    ' read and is dropped.
                    If codeLine Is Nothing Then Exit Do

                    Dim valueLine As String = sr.ReadLine()
                    If valueLine Is Nothing Then Exit Do

                    Dim codeNum As Integer
                    ' When the code line is not an integer, both lines are still consumed and the
                    ' pair is skipped. The next iteration therefore stays aligned on a code line.
                    If Integer.TryParse(codeLine.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, codeNum) Then
                        result.Add(New DxfPair With {.Code = codeNum, .Value = valueLine.Trim()})
                    End If
                Loop
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' CP1254'e geri dönüş için BOM-siz strict UTF-8 encoding oluşturur
    ''' </summary>
    Private Shared Function CreateStrictUtf8Encoding() As Encoding
        ' No BOM is emitted, and throwOnInvalidBytes is true. The second setting is what turns a
        ' non-UTF-8 byte into the DecoderFallbackException that triggers the code page 1254 retry.
        Return New UTF8Encoding(False, True)
    End Function

    ''' <summary>
    ''' Belirlenen encoding ile DXF çiftlerini oku (StreamReader(Stream, Encoding) kullanarak)
    ''' </summary>
    Private Shared Function ReadDxfPairsWithEncoding(ByVal filePath As String, ByVal enc As Encoding) As List(Of DxfPair)
        ' Dynamic capacity estimate from file size
        Dim filesize As Long = 1024L
        ' Pairs the file exactly like ReadDxfPairsStream: same capacity estimate, same BOM
        ' detection, same skipping of pairs with a non-integer code line and same trimming. Only
        ' the encoding argument differs between calls.
        Try
            Dim fi As New FileInfo(filePath)
            filesize = Math.Max(16L, fi.Length \ 14)
        Catch
            filesize = 1024L
        End Try

        Dim effectiveCapacity As Integer = CInt(Math.Min(filesize \ 2, Integer.MaxValue))
        Dim result As New List(Of DxfPair)(Math.Max(64, effectiveCapacity))

        ' FileStream + StreamReader(Stream), 64 KB buffer
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 65536)
            Using sr As New StreamReader(fs, enc, True, 65536)
                Do While Not sr.EndOfStream
                    Dim codeLine As String = sr.ReadLine()
                    If codeLine Is Nothing Then Exit Do

                    Dim valueLine As String = sr.ReadLine()
                    If valueLine Is Nothing Then Exit Do

                    Dim codeNum As Integer
                    If Integer.TryParse(codeLine.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, codeNum) Then
                        result.Add(New DxfPair With {.Code = codeNum, .Value = valueLine.Trim()})
                    End If
                Loop
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' C1: Bölüm indeksi oluştur — tüm SECTION/ENDSEC bloklarını tek O(N) geçişte bulun
    ''' Sonuç: dictionary { "TABLES" → {Start, End}, "BLOCKS" → {...}, ... }
    ''' Her Extract* metod bunu kullanır
    ''' </summary>
    Private Shared Function IndexSections(ByVal pairs As List(Of DxfPair)) As Dictionary(Of String, SectionRange)
        ' Names are compared case-insensitively, so a lookup for "entities" finds a section
        ' written "ENTITIES".
        Dim result As New Dictionary(Of String, SectionRange)(StringComparer.OrdinalIgnoreCase)
        Dim currentSection As String = Nothing
        Dim sectionStart As Integer = -1

        ' A single pass over all pairs; memory is one dictionary entry per distinct section name.
        For i As Integer = 0 To pairs.Count - 1
            Dim pair = pairs(i)

            ' SECTION başlıyor
            If pair.Code = 0 AndAlso String.Equals(pair.Value, "SECTION", StringComparison.OrdinalIgnoreCase) Then
                ' The name must be the very next pair with code 2. Otherwise currentSection stays
                ' as it was, which is Nothing after a previous ENDSEC, and the matching ENDSEC
                ' records nothing.
                If i + 1 < pairs.Count AndAlso pairs(i + 1).Code = 2 Then
                    currentSection = pairs(i + 1).Value
                    sectionStart = i + 2
                End If
                ' ENDSEC sonunda
            ElseIf pair.Code = 0 AndAlso String.Equals(pair.Value, "ENDSEC", StringComparison.OrdinalIgnoreCase) Then
                ' ENDSEC without an open section is ignored. A section name that appears twice
                ' keeps the range of its later occurrence because the assignment overwrites.
                If currentSection IsNot Nothing AndAlso sectionStart >= 0 Then
                    ' Example: SECTION at index 10 and name at 11 give StartIndex 12; ENDSEC at
                    ' index 400 gives EndIndex 400.
                    result(currentSection) = New SectionRange With {
                        .StartIndex = sectionStart,
                        .EndIndex = i
                    }
                End If
                ' Reset so stray ENDSEC pairs after this one cannot reuse the closed section's
                ' name.
                currentSection = Nothing
                sectionStart = -1
            End If
        Next

        Return result
    End Function

    ''' <summary>C1: Bölüm aralığı al — adı büyük/küçük harf duyarsız, null-safe</summary>
    Private Shared Function TryGetSection(
        ByVal sections As Dictionary(Of String, SectionRange),
        ByVal name As String,
        ByRef startIdx As Integer,
        ByRef endIdx As Integer
    ) As Boolean
        Dim found As SectionRange = Nothing
        ' A missing dictionary, or a name not found, falls through to the zero range and False.
        If sections IsNot Nothing AndAlso sections.TryGetValue(name, found) Then
            startIdx = Math.Max(0, found.StartIndex)
            endIdx = Math.Min(found.EndIndex, Integer.MaxValue)
            ' An empty section such as SECTION / 2 ENTITIES / ENDSEC has start equal to end and
            ' reports False. Callers then return their empty defaults without scanning.
            Return startIdx < endIdx
        End If
        ' Both out values are zeroed on failure, so callers never read stale indexes.
        startIdx = 0
        endIdx = 0
        Return False
    End Function

    ''' <summary>
    ''' C1: İndeks tabanlı LAYER tablosu taraması
    ''' </summary>
    Private Shared Sub ExtractLayersFromRange(ByVal pairs As List(Of DxfPair), ByVal sections As Dictionary(Of String, SectionRange), ByVal layerManager As LayerManager)
        ' Without a manager there is nowhere to store layers; entities still get unregistered
        ' layers later through GetOrCreateLayer.
        If layerManager Is Nothing Then Return

        Dim startIdx As Integer, endIdx As Integer
        If Not TryGetSection(sections, "TABLES", startIdx, endIdx) Then Return

        Dim inLayerTable As Boolean = False
        Dim inLayerRecord As Boolean = False
        ' Holds the group codes of the record being read. It is flushed into a Layer at the next
        ' LAYER marker, at ENDTAB, at the next TABLE, or at the end of the section.
        Dim currentLayerData As New Dictionary(Of Integer, String)

        Dim i As Integer = startIdx
        While i < endIdx
            Dim p = pairs(i)

            ' TABLE başlıyor
            If p.Code = 0 AndAlso String.Equals(p.Value, "TABLE", StringComparison.OrdinalIgnoreCase) Then
                ' Önceki tablo son katman tablosu ise kaydet
                If inLayerTable AndAlso currentLayerData.Count > 0 Then
                    ' Flushes a record when a new TABLE begins before ENDTAB closed the layer
                    ' table.
                    CreateLayerFromData(currentLayerData, layerManager)
                    currentLayerData.Clear()
                End If

                ' Yeni tablo: bir sonraki değerin LAYER olup olmadığını kontrol et
                If i + 1 < endIdx AndAlso pairs(i + 1).Code = 2 Then
                    ' Example: 0 TABLE / 2 LAYER switches on layer mode; 0 TABLE / 2 LTYPE
                    ' switches it off.
                    inLayerTable = String.Equals(pairs(i + 1).Value, "LAYER", StringComparison.OrdinalIgnoreCase)
                Else
                    inLayerTable = False
                End If
                inLayerRecord = False
                ' Skips the TABLE marker and the pair after it, whether or not that pair is the
                ' name.
                i += 2  ' TABLE + tablo adı atlanır

            ElseIf inLayerTable AndAlso p.Code = 0 AndAlso String.Equals(p.Value, "ENDTAB", StringComparison.OrdinalIgnoreCase) Then
                ' Tablo kapanıyor, son katmanı kaydet
                If currentLayerData.Count > 0 Then
                    CreateLayerFromData(currentLayerData, layerManager)
                    currentLayerData.Clear()
                End If
                inLayerTable = False
                i += 1

            ElseIf inLayerTable AndAlso p.Code = 0 AndAlso String.Equals(p.Value, "LAYER", StringComparison.OrdinalIgnoreCase) Then
                ' Yeni katman başlıyor, önceki katmanı kaydet
                inLayerRecord = True
                ' A LAYER marker ends the previous record; table header pairs before the first
                ' LAYER marker are not collected, because inLayerRecord is still False then.
                If currentLayerData.Count > 0 Then
                    CreateLayerFromData(currentLayerData, layerManager)
                    currentLayerData.Clear()
                End If
                i += 1

            Else
                ' Code 0 pairs are never stored. Repeated codes overwrite earlier ones, so a
                ' record with two code 100 pairs keeps only the second.
                If inLayerTable AndAlso inLayerRecord AndAlso p.Code <> 0 Then
                    currentLayerData(p.Code) = p.Value
                End If
                i += 1
            End If
        End While

        ' Son katmanı kaydet
        If inLayerTable AndAlso currentLayerData.Count > 0 Then
            ' Covers a TABLES range that ends without ENDTAB after the last layer record.
            CreateLayerFromData(currentLayerData, layerManager)
        End If
    End Sub

    ''' <summary>
    ''' C1: İndeks tabanlı TABLES (STYLE) taraması
    ''' </summary>
    Private Shared Function ExtractTextStylesFromRange(ByVal pairs As List(Of DxfImporter.DxfPair), ByVal sections As Dictionary(Of String, SectionRange)) As Dictionary(Of String, String)
        ' Maps a style name, case-insensitively, to its font string after Turkish escape
        ' replacement; it is empty when TABLES is missing or has no STYLE table.
        Dim textStyles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim startIdx As Integer, endIdx As Integer
        ' No TABLES section means every style lookup later misses and MapDxfFontToDotNet falls
        ' back to "Arial".
        If Not TryGetSection(sections, "TABLES", startIdx, endIdx) Then Return textStyles

        Dim inTextStyleTable As Boolean = False
        Dim currentStyleName As String = Nothing
        Dim currentFont As String = Nothing

        Dim i As Integer = startIdx
        While i < endIdx
            Dim p = pairs(i)

            ' TABLE başlıyor
            If p.Code = 0 AndAlso String.Equals(p.Value, "TABLE", StringComparison.OrdinalIgnoreCase) Then
                ' Önceki tablo son stil tablosu ise kaydet
                If inTextStyleTable AndAlso currentStyleName IsNot Nothing AndAlso currentFont IsNot Nothing Then
                    ' A style is stored only when both a name and a font were seen. Its font goes
                    ' through FixTurkishCharacters at save time, while the name was fixed when
                    ' read.
                    textStyles(currentStyleName) = FixTurkishCharacters(currentFont)
                End If
                currentStyleName = Nothing
                currentFont = Nothing

                ' Yeni tablo: bir sonraki değerin STYLE olup olmadığını kontrol et
                If i + 1 < endIdx AndAlso pairs(i + 1).Code = 2 Then
                    ' Same switching rule as the layer scan: only a TABLE whose next pair is 2
                    ' STYLE enables collection.
                    inTextStyleTable = String.Equals(pairs(i + 1).Value, "STYLE", StringComparison.OrdinalIgnoreCase)
                Else
                    inTextStyleTable = False
                End If
                ' Skipping the table name pair matters here: the table's own 2 STYLE would
                ' otherwise be read as the first style's name.
                i += 2

            ElseIf inTextStyleTable AndAlso p.Code = 0 AndAlso String.Equals(p.Value, "ENDTAB", StringComparison.OrdinalIgnoreCase) Then
                ' Tablo kapanıyor, son stili kaydet
                If currentStyleName IsNot Nothing AndAlso currentFont IsNot Nothing Then
                    textStyles(currentStyleName) = FixTurkishCharacters(currentFont)
                End If
                inTextStyleTable = False
                currentStyleName = Nothing
                currentFont = Nothing
                i += 1

            ElseIf inTextStyleTable AndAlso p.Code = 0 AndAlso String.Equals(p.Value, "STYLE", StringComparison.OrdinalIgnoreCase) Then
                ' Yeni stil başlıyor, önceki stili kaydet
                If currentStyleName IsNot Nothing AndAlso currentFont IsNot Nothing Then
                    ' A STYLE marker closes the previous record; a duplicate style name replaces
                    ' the earlier entry.
                    textStyles(currentStyleName) = FixTurkishCharacters(currentFont)
                End If
                currentStyleName = Nothing
                currentFont = Nothing
                i += 1

            Else
                If inTextStyleTable Then
                    ' The last code 2 in a record wins as the style name.
                    If p.Code = 2 Then currentStyleName = FixTurkishCharacters(p.Value)
                    ' Code 3 always sets the font, even to an empty string.
                    If p.Code = 3 Then currentFont = p.Value
                    ' Code 4 is used only while the font is still empty, e.g. 3 "" followed by 4
                    ' "x.shx" yields "x.shx". A code 3 that comes after code 4 replaces it.
                    If p.Code = 4 AndAlso Not String.IsNullOrEmpty(p.Value) AndAlso String.IsNullOrEmpty(currentFont) Then
                        currentFont = p.Value
                    End If
                End If
                i += 1
            End If
        End While
        ' Styles are keyed by fixed name; callers look up the name read from each entity's code 7,
        ' also passed through FixTurkishCharacters.
        Return textStyles
    End Function

    ''' <summary>
    ''' C1: İndeks tabanlı BLOCKS taraması
    ''' </summary>
    Private Shared Function ExtractBlocksFromRange(ByVal pairs As List(Of DxfImporter.DxfPair), ByVal sections As Dictionary(Of String, SectionRange), ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String)) As Dictionary(Of String, List(Of Entity))
        ' Block name to its entity list, case-insensitive. Definitions are stored relative to
        ' their base point and in file order.
        Dim blockDefs As New Dictionary(Of String, List(Of Entity))(StringComparer.OrdinalIgnoreCase)

        Dim startIdx As Integer, endIdx As Integer
        If Not TryGetSection(sections, "BLOCKS", startIdx, endIdx) Then Return blockDefs

        ' currentBlockName being Nothing means "outside a block": pairs between ENDBLK and the
        ' next BLOCK are skipped.
        Dim currentBlockName As String = Nothing
        ' Reused across blocks and cleared at each BLOCK; the ENDBLK step saves a copy so the
        ' stored list survives the clearing.
        Dim currentBlockEntities As List(Of Entity) = New List(Of Entity)()
        Dim currentBlockBasePoint As PointF = New PointF(0, 0)

        Dim i As Integer = startIdx
        While i < endIdx
            Dim p = pairs(i)

            ' BLOCK başlangıcı
            If p.Code = 0 AndAlso String.Equals(p.Value, "BLOCK", StringComparison.OrdinalIgnoreCase) Then
                ' Reset first so a block header without code 2 or 10/20 does not inherit the
                ' previous block's values.
                currentBlockEntities.Clear()
                currentBlockName = Nothing
                currentBlockBasePoint = New PointF(0, 0)

                ' İlgili veri çiftlerini ara (2 = isim, 10/20 = base point)
                Dim j As Integer = i + 1
                ' The header runs until the next code 0 pair; later code 2 pairs overwrite earlier
                ' ones, and codes other than 2, 10 and 20 are ignored.
                While j < endIdx AndAlso pairs(j).Code <> 0
                    If pairs(j).Code = 2 Then
                        currentBlockName = FixTurkishCharacters(pairs(j).Value)
                    ElseIf pairs(j).Code = 10 Then
                        currentBlockBasePoint.X = ParseSingle(pairs(j).Value)
                    ElseIf pairs(j).Code = 20 Then
                        currentBlockBasePoint.Y = ParseSingle(pairs(j).Value)
                    End If
                    j += 1
                End While
                ' Leaves i on the first code 0 after the header, which is either the block's first
                ' entity or its ENDBLK.
                i = j

                ' ENDBLK => bloğu kaydet
            ElseIf p.Code = 0 AndAlso String.Equals(p.Value, "ENDBLK", StringComparison.OrdinalIgnoreCase) Then
                ' Only the first definition of a name is kept; a later block with the same name is
                ' parsed but discarded at its ENDBLK.
                If currentBlockName IsNot Nothing AndAlso Not blockDefs.ContainsKey(currentBlockName) Then
                    ' Base point offset varsa entity'leri kaydır
                    If Math.Abs(currentBlockBasePoint.X) > 0.0001 OrElse Math.Abs(currentBlockBasePoint.Y) > 0.0001 Then
                        ' Example: base point (5,5) moves a block LINE (5,5)-(10,5) to
                        ' (0,0)-(5,0), so CreateInsert can place it by adding the insertion point.
                        For Each ent As Entity In currentBlockEntities
                            If ent IsNot Nothing Then
                                OffsetEntity(ent, New PointF(-currentBlockBasePoint.X, -currentBlockBasePoint.Y))
                            End If
                        Next
                    End If
                    ' Entity'lerin kopyasını sakla (sonraki blok listeyi temizlediğinde karışmaması için)
                    blockDefs(currentBlockName) = New List(Of Entity)(currentBlockEntities)
                End If
                ' Clearing the name makes any pairs before the next BLOCK fall to the skip branch.
                currentBlockName = Nothing
                i += 1

            ElseIf p.Code = 0 AndAlso currentBlockName IsNot Nothing Then
                ' Blok içi entity
                Dim entityType As String = p.Value
                ' The range starts after the type marker, so builders see only the entity's
                ' attribute pairs.
                Dim entityStartIdx As Integer = i + 1
                ' Block-internal entities use the same delimiting and builders as ENTITIES. An
                ' INSERT inside a block can only resolve blocks that were stored earlier in the
                ' section.
                Dim entityEndIdx As Integer = FindEntityEndIndex(pairs, entityStartIdx, endIdx, entityType)
                Dim ent As Entity = CreateEntity(entityType, pairs, entityStartIdx, entityEndIdx, layerManager, textStyles, blockDefs)
                If ent IsNot Nothing Then
                    currentBlockEntities.Add(ent)
                End If
                ' Jumps to the next code 0 pair so the next entity or ENDBLK is seen by the loop.
                i = entityEndIdx

            Else
                ' Header pairs of ENDBLK and anything outside a block land here and are stepped
                ' over one at a time.
                i += 1
            End If
        End While
        Return blockDefs
    End Function

    ''' <summary>
    ''' C1: İndeks tabanlı ENTITIES taraması
    ''' </summary>
    Private Shared Function ExtractEntitiesFromRange(ByVal pairs As List(Of DxfImporter.DxfPair), ByVal sections As Dictionary(Of String, SectionRange), ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String), ByVal blockDefs As Dictionary(Of String, List(Of Entity))) As List(Of Entity)
        ' Result in file order; records whose builder returns Nothing are left out.
        Dim entities As New List(Of Entity)()

        Dim startIdx As Integer, endIdx As Integer
        ' Returns an empty list when ENTITIES is absent or empty. Otherwise the list is presized
        ' at one slot per six pairs, e.g. 60,000 pairs give 10,000 slots, and never fewer than 64.
        If Not TryGetSection(sections, "ENTITIES", startIdx, endIdx) Then Return entities

        ' Entity sayısı önceden bilinmiyor, dynamic capacity
        entities.Capacity = Math.Max(64, (endIdx - startIdx) \ 6)

        Dim i As Integer = startIdx
        While i < endIdx
            Dim p = pairs(i)

            ' Yeni entity başlangıcı
            If p.Code = 0 Then
                ' The type string is passed through unchanged; CreateEntity upper-cases it for
                ' dispatch.
                Dim entityType As String = p.Value
                Dim entityStartIdx As Integer = i + 1
                ' The returned end is never below entityStartIdx, so the loop always advances even
                ' for a record with no attributes.
                Dim entityEndIdx As Integer = FindEntityEndIndex(pairs, entityStartIdx, endIdx, entityType)
                Dim ent As Entity = CreateEntity(entityType, pairs, entityStartIdx, entityEndIdx, layerManager, textStyles, blockDefs)
                If ent IsNot Nothing Then
                    entities.Add(ent)
                End If
                ' i now points at the following code 0 pair or at the section end.
                i = entityEndIdx

            Else
                ' Non-zero pairs before the first entity marker are skipped one by one.
                i += 1
            End If
        End While
        Return entities
    End Function

    ''' <summary>C2: Entity sonu indeksi bul — sadece string tabanlı kontrol</summary>
    Private Shared Function FindEntityEndIndex(ByVal pairs As List(Of DxfPair), ByVal startIdx As Integer, ByVal limitIdx As Integer, ByVal entityType As String) As Integer
        ' Returns an exclusive end: the index of the next code 0 pair that belongs to another
        ' record, or limitIdx.
        Dim i As Integer = startIdx

        ' POLYLINE için SEQEND olana kadar devam et
        If String.Equals(entityType, "POLYLINE", StringComparison.OrdinalIgnoreCase) Then
            ' A POLYLINE record includes its VERTEX markers and their attributes, which
            ' CreatePolyline needs, so ordinary code 0 pairs do not end it here.
            While i < limitIdx
                ' If no SEQEND appears before limitIdx, the whole rest of the range is taken as
                ' this polyline.
                If pairs(i).Code = 0 AndAlso String.Equals(pairs(i).Value, "SEQEND", StringComparison.OrdinalIgnoreCase) Then
                    ' SEQEND'den sonraki ekstra verileri atla
                    While i < limitIdx AndAlso pairs(i).Code <> 0
                        i += 1
                    End While
                    ' The returned index is that of the SEQEND pair; the caller's next step reads
                    ' SEQEND as its own record, which yields no entity because it has no 10/20
                    ' pair.
                    Exit While
                End If
                i += 1
            End While
        Else
            ' Diğer entity'ler - sadece sonraki entity'ye kadar git
            While i < limitIdx AndAlso pairs(i).Code <> 0
                ' Other record types end at the first code 0 pair, e.g. a LINE's pairs stop where
                ' the next 0 LINE begins.
                i += 1
            End While
        End If

        ' The returned value doubles as the caller's next loop index.
        Return i
    End Function

    ''' <summary>
    ''' Entity tipine göre ilgili Create* metodunu çağırır
    ''' Her entity tipi için GroupCode → property mapping
    ''' </summary>
    Private Shared Function CreateEntity(ByVal entityType As String, ByVal pairs As List(Of DxfPair), ByVal startIdx As Integer, ByVal endIdx As Integer, ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String), ByVal blockDefs As Dictionary(Of String, List(Of Entity))) As Entity
        ' Any exception from a builder is swallowed below, so one malformed record drops only that
        ' entity and the import continues.
        Try
            ' Upper-casing with the invariant culture keeps matching independent of the user's
            ' locale, e.g. "line" still selects CreateLine on a Turkish system.
            Select Case entityType.ToUpperInvariant
                Case "LINE" : Return CreateLine(pairs, startIdx, endIdx, layerManager)
                Case "LWPOLYLINE" : Return CreateLwPolyline(pairs, startIdx, endIdx, layerManager)
                Case "POLYLINE" : Return CreatePolyline(pairs, startIdx, endIdx, layerManager)
                Case "ARC" : Return CreateArc(pairs, startIdx, endIdx, layerManager)
                Case "CIRCLE" : Return CreateCircle(pairs, startIdx, endIdx, layerManager)
                Case "TEXT" : Return CreateText(pairs, startIdx, endIdx, layerManager, textStyles)
                Case "MTEXT" : Return CreateMText(pairs, startIdx, endIdx, layerManager, textStyles)
                Case "ELLIPSE" : Return CreateEllipse(pairs, startIdx, endIdx, layerManager)
                Case "SPLINE" : Return CreateSpline(pairs, startIdx, endIdx, layerManager)
                Case "INSERT" : Return CreateInsert(pairs, startIdx, endIdx, layerManager, blockDefs)
                Case "HATCH" : Return CreateHatch(pairs, startIdx, endIdx, layerManager)
                Case "MLINE" : Return CreateMline(pairs, startIdx, endIdx, layerManager)
                ' 3DFACE corners are used in file order without reordering.
                Case "3DFACE" : Return CreateSolid(pairs, startIdx, endIdx, layerManager)
                ' SOLID and TRACE share CreateSolid and then have their third and fourth corners
                ' swapped by OrderSolidCorners.
                Case "SOLID", "TRACE" : Return OrderSolidCorners(CreateSolid(pairs, startIdx, endIdx, layerManager))
                ' RAY is drawn like XLINE, as a long segment extending both ways from the base
                ' point.
                Case "XLINE", "RAY" : Return CreateXLine(pairs, startIdx, endIdx, layerManager)
                Case "POINT" : Return CreatePoint(pairs, startIdx, endIdx, layerManager)
                ' Receives block definitions because a DIMENSION can point at a stored block with
                ' its drawn geometry.
                Case "DIMENSION" : Return CreateDimensionFallback(pairs, startIdx, endIdx, layerManager, textStyles, blockDefs)
                Case "LEADER" : Return CreateLeaderFallback(pairs, startIdx, endIdx, layerManager)
                ' ATTRIB records following an INSERT are separate code 0 records, so each becomes
                ' its own TextEntity at its stored position.
                Case "ATTDEF", "ATTRIB" : Return CreateAttribText(pairs, startIdx, endIdx, layerManager, textStyles)
                ' These types produce no entity at all.
                Case "WIPEOUT", "IMAGE", "OLE2FRAME", "3DSOLID", "BODY", "REGION", "VIEWPORT"
                    ' Intentionally unsupported: no valid fallback geometry exists for these
                    ' (raster images, OLE objects, 3D solids, bodies, paper-space viewports, ACIS regions).
                    ' Return Nothing — the caller checks for Nothing before adding to entity list.
                    Return Nothing
                ' Any other type becomes a dashed gray box if its pairs contain coordinates.
                Case Else : Return CreateUnsupportedBBox(entityType, pairs, startIdx, endIdx, layerManager)
            End Select
        Catch ex As Exception
            ' Returning Nothing lets both the block and entity scanners skip the record without
            ' special handling.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Desteklenmeyen entity tiplerini gri kesikli bounding boxla render eder.
    ''' Akış bozmadan görsel geri bildirim sağlar.
    ''' </summary>
    Private Shared Function CreateUnsupportedBBox(ByVal entityType As String, ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As Entity
        ' Tüm 10/20 vertex çiftlerini tara → bbox çıkar
        Dim minX As Single = Single.MaxValue
        ' Starting min at MaxValue and max at MinValue lets the first point set all four bounds.
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue
        Dim layerName As String = "0"
        Dim found As Boolean = False

        ' The last code 8 in the record decides the layer; records without one go to layer "0".
        For i As Integer = s To e - 1
            Dim p = pairs(i)
            If p.Code = 8 Then layerName = FixTurkishCharacters(p.Value)
            ' Only a 10 immediately followed by a 20 counts as a point, so lone X values or other
            ' coordinate codes are ignored.
            If p.Code = 10 AndAlso i + 1 < e AndAlso pairs(i + 1).Code = 20 Then
                Dim x As Single = ParseSingle(p.Value)
                Dim y As Single = ParseSingle(pairs(i + 1).Value)
                If x < minX Then minX = x
                If x > maxX Then maxX = x
                If y < minY Then minY = y
                If y > maxY Then maxY = y
                found = True
            End If
        Next

        ' Nothing is drawn when no point was found, or when the box sits at the origin with both
        ' maxima below 1. Otherwise width and height are at least 0.01, so a single point still
        ' gives a visible box.
        If Not found Then Return Nothing

        ' (0,0) çevresindeki boş kutuyu atla
        If Math.Abs(minX) < 0.001F AndAlso Math.Abs(minY) < 0.001F AndAlso maxX < 1.0F AndAlso maxY < 1.0F Then Return Nothing

        ' Minimum boyut koruması
        Dim r As RectangleF = New RectangleF(
            minX, minY,
            Math.Max(maxX - minX, 0.01F),
            Math.Max(maxY - minY, 0.01F))

        ' The box is put on the record's layer, creating that layer when it is not registered yet.
        Dim layer As Layer = GetOrCreateLayer(layerName, layerManager)

        ' Fixed gray and "Dash" values mark the box as a placeholder; no color, line type or
        ' weight codes from the record are read.
        Dim rect As New RectangleEntity(r)
        rect.Layer = layer.Name
        rect.Color = "Gray"      ' Gri — görsel teyit
        rect.LineType = "Dash"    ' Kesikli — unsupported entity göstergesi
        Return rect
    End Function


    ''' <summary>
    ''' Renk çözümlemelerini tek noktada topla (true color varsa o, yoksa ACI)
    ''' </summary>
    Private Shared Function ResolveEntityColor(ByVal colorCode As Integer, ByVal trueColorCode As Integer) As String
        ' A true color from code 420 takes priority over the index color whenever it was parsed as
        ' non-negative.
        If trueColorCode >= 0 Then
            ' Example: 16711680 splits into 255, 0, 0 and yields "#FF0000"; the top byte is
            ' ignored.
            Dim b0 As Integer = (trueColorCode >> 16) And &HFF
            Dim b1 As Integer = (trueColorCode >> 8) And &HFF
            Dim b2 As Integer = trueColorCode And &HFF
            Return "#" & b0.ToString("X2") & b1.ToString("X2") & b2.ToString("X2")
        End If
        ' Math.Abs maps a negative index to the same color as its positive value, e.g. -1 and 1
        ' both give "Red".
        Return DxfImporter.AciToColorName(Math.Abs(colorCode))
    End Function

    ' --- Entity Creation Helpers ----------------------------------------------------

    Private Shared Function CreateInsert(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager, ByVal blockDefs As Dictionary(Of String, List(Of Entity))) As BlockEntity
        ' An empty name means no code 2 was seen; the lookup below then fails and the INSERT
        ' yields Nothing.
        Dim blockName As String = ""
        Dim insX As Single = 0F, insY As Single = 0F
        Dim scX As Single = 1F, scY As Single = 1F
        Dim rot As Single = 0F
        Dim layName As String = "0"
        ' 256 is the default index color, which AciToColorName turns into "ByLayer"; -1 means no
        ' true color was given.
        Dim colorCode As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        ' Line-weight defaults to -3 when code 370 is absent, which maps to weight 0 with the
        ' by-layer flag set.
        Dim lwCode As Integer = -3  ' ByLayer default in DXF

        ' Integer.TryParse writes 0 into its target when parsing fails, so an unreadable 62
        ' becomes 0, i.e. "ByBlock". Repeated codes overwrite, so the last value wins.
        For i As Integer = s To e - 1
            Dim pair = pairs(i)
            Select Case pair.Code
                Case 2 : blockName = FixTurkishCharacters(pair.Value)
                Case 10 : insX = ParseSingle(pair.Value)
                Case 20 : insY = ParseSingle(pair.Value)
                Case 41 : scX = ParseSingle(pair.Value)
                Case 42 : scY = ParseSingle(pair.Value)
                Case 50 : rot = ParseSingle(pair.Value)
                Case 8 : layName = FixTurkishCharacters(pair.Value)
                Case 62 : Integer.TryParse(pair.Value, colorCode)
                Case 420 : Integer.TryParse(pair.Value, tcCode)
                Case 6 : lt = pair.Value
                Case 370 : Integer.TryParse(pair.Value, lwCode)
            End Select
        Next

        ' Blok tanımı varsa entity listesi oluştur
        If Not String.IsNullOrEmpty(blockName) AndAlso blockDefs IsNot Nothing AndAlso blockDefs.ContainsKey(blockName) Then
            ' Reached only when the block was defined earlier; an unknown block name makes the
            ' INSERT produce no entity at all.
            Dim layer = GetOrCreateLayer(layName, layerManager)
            Dim blockEnt As New BlockEntity()
            blockEnt.BlockName = blockName
            blockEnt.InsertionPoint = New PointF(insX, insY)
            blockEnt.ScaleX = scX
            blockEnt.ScaleY = scY
            blockEnt.Rotation = rot
            blockEnt.Layer = layer.Name
            blockEnt.Color = ResolveEntityColor(colorCode, tcCode)
            blockEnt.LineType = ConvertDxfLineType(lt)
            blockEnt.LineWeight = GetLineWeightFromDxfCode(lwCode)
            ' Codes -3 and -1 set the by-layer flag; any other code, including -2, leaves it False
            ' with the weight from the table.
            blockEnt.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)  ' -3=ByLayer, -1=ByBlock=>def BYLAYER

            ' Block definition'daki entity'leri klonla ve transform et
            For Each ent As Entity In blockDefs(blockName)
                ' Each use gets its own clones, so transforming them leaves the stored definition
                ' untouched for later INSERTs.
                Dim clone As Entity = ent.Clone()
                If clone IsNot Nothing Then
                    ' Clones are moved into world coordinates here. The InsertionPoint, scale and
                    ' rotation stored on blockEnt describe that transform but are not applied
                    ' again by this method.
                    TransformEntity(clone, New PointF(insX, insY), scX, scY, rot)
                    blockEnt.Entities.Add(clone)
                End If
            Next

            ' Returned even when every clone came back Nothing; the BlockEntity then has no
            ' children.
            Return blockEnt
        End If

        ' Blok tanımı yoksa null dön
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a polyline from a POLYLINE record whose range, set by FindEntityEndIndex, includes
    ''' its VERTEX sub-records. Vertex bulges are not read, so arcs in old-style polylines become
    ''' straight segments.
    ''' </summary>
    Private Shared Function CreatePolyline(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As PolylineEntity
        Dim points As New List(Of PointF)()
        Dim layerName As String = "0"
        Dim inVertex As Boolean = False
        Dim curVx As System.Nullable(Of Single) = Nothing
        Dim curVy As System.Nullable(Of Single) = Nothing
        Dim colorCode As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim isClosed As Boolean = False

        For i As Integer = s To e - 1
            Dim pair = pairs(i)
            ' Header values (layer, flags, color, line type, weight) are read only before the
            ' first VERTEX, so a vertex's own code 8 or 70 cannot replace the polyline's.
            If pair.Code = 8 AndAlso Not inVertex Then
                layerName = FixTurkishCharacters(pair.Value)
            ElseIf pair.Code = 70 AndAlso Not inVertex Then
                Dim flagVal As Integer = 0
                If Integer.TryParse(pair.Value, flagVal) Then
                    If (flagVal And 1) = 1 Then isClosed = True
                End If
            ElseIf pair.Code = 62 AndAlso Not inVertex Then
                Integer.TryParse(pair.Value, colorCode)
            ElseIf pair.Code = 420 AndAlso Not inVertex Then
                Integer.TryParse(pair.Value, tcCode)
            ElseIf pair.Code = 6 AndAlso Not inVertex Then
                lt = pair.Value
            ElseIf pair.Code = 370 AndAlso Not inVertex Then
                Integer.TryParse(pair.Value, lwCode)
            ElseIf pair.Code = 0 AndAlso String.Equals(pair.Value, "VERTEX", StringComparison.OrdinalIgnoreCase) Then
                ' Each VERTEX marker flushes the previous vertex when both of its coordinates were
                ' seen; a vertex missing X or Y is dropped.
                inVertex = True
                If curVx.HasValue AndAlso curVy.HasValue Then
                    points.Add(New PointF(curVx.Value, curVy.Value))
                End If
                curVx = Nothing
                curVy = Nothing
            ElseIf inVertex Then
                If pair.Code = 10 Then
                    curVx = ParseSingle(pair.Value)
                ElseIf pair.Code = 20 Then
                    curVy = ParseSingle(pair.Value)
                ElseIf pair.Code = 0 Then
                    ' Any other code 0 inside the range closes the current vertex and leaves
                    ' vertex mode.
                    If curVx.HasValue AndAlso curVy.HasValue Then
                        points.Add(New PointF(curVx.Value, curVy.Value))
                    End If
                    inVertex = False
                    curVx = Nothing
                    curVy = Nothing
                End If
            End If
        Next

        ' The range usually stops at SEQEND, so the last vertex is still open here and has to be
        ' flushed explicitly.
        If inVertex AndAlso curVx.HasValue AndAlso curVy.HasValue Then
            points.Add(New PointF(curVx.Value, curVy.Value))
        End If

        ' A polyline with fewer than two usable vertices yields no entity.
        If points.Count < 2 Then Return Nothing
        ' Closing repeats the first point at the end, e.g. three vertices become four points; a
        ' closed two-point polyline is left open in its point list.
        If isClosed AndAlso points.Count >= 3 Then points.Add(points(0))

        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New PolylineEntity(points, False)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(colorCode, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.IsClosed = isClosed
        Return ent
    End Function

    ''' <summary>
    ''' Builds a spline from control points (10/20), knots (40), degree (71) and the closed bit of
    ''' code 70. Fit points and weights are not read.
    ''' </summary>
    Private Shared Function CreateSpline(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As SplineEntity
        Dim cp As New List(Of PointF)()
        Dim k As New List(Of Single)()
        Dim cx As System.Nullable(Of Single) = Nothing
        Dim layerName As String = "0"
        Dim degree As Integer = 3
        Dim isClosed As Boolean = False
        Dim colorCode As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, colorCode)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                ' Only bit 1 of the flags is tested, e.g. 11 (binary 1011) counts as closed.
                Case 70
                    Dim cf As Integer = 0
                    If Integer.TryParse(p.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, cf) Then
                        If (cf And 1) = 1 Then isClosed = True
                    End If
                ' Degree stays 3 when code 71 is absent; an unparsable 71 sets it to 0 through
                ' TryParse.
                Case 71 : Integer.TryParse(p.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, degree)
                ' Every code 40 is appended in file order, so the knot vector keeps the file's
                ' sequence and length.
                Case 40 : k.Add(ParseSingle(p.Value))
                ' A second 10 before its 20 overwrites the pending X.
                Case 10 : cx = ParseSingle(p.Value)
                Case 20
                    ' A 20 without a pending X is ignored, so stray Y values never create points.
                    If cx.HasValue Then
                        cp.Add(New PointF(cx.Value, ParseSingle(p.Value)))
                        cx = Nothing
                    End If
            End Select
        Next

        ' Fewer than two control points yields no entity.
        If cp.Count < 2 Then Return Nothing
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New SplineEntity(cp, degree)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(colorCode, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.IsClosed = isClosed
        ' Knots are set after construction, so the cache is invalidated afterwards to drop
        ' anything the constructor computed without them.
        ent.Knots = k
        ent.InvalidateCache()
        Return ent
    End Function

    ''' <summary>
    ''' Missing coordinates default to 0, so a LINE without 11/21 ends at the origin.
    ''' </summary>
    Private Shared Function CreateLine(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As LineEntity
        Dim sx As Single = 0F, sy As Single = 0F
        Dim ex As Single = 0F, ey As Single = 0F
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : sx = ParseSingle(p.Value)
                Case 20 : sy = ParseSingle(p.Value)
                Case 11 : ex = ParseSingle(p.Value)
                Case 21 : ey = ParseSingle(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New LineEntity(New PointF(sx, sy), New PointF(ex, ey))
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ' Unlike the other builders, code -2 also sets the by-layer flag here.
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -2 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Expands an LWPOLYLINE into straight points, replacing each bulged segment by arc points from
    ''' AddBulgeArcPoints.
    ''' </summary>
    Private Shared Function CreateLwPolyline(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As PolylineEntity
        ' Each entry pairs a vertex with the bulge of the segment that leaves it.
        Dim vratios As New List(Of Tuple(Of PointF, Single))()
        Dim vx As Single? = Nothing
        Dim vy As Single? = Nothing
        Dim vBulge As Single = 0F
        Dim layerName As String = "0"
        Dim isClosed As Boolean = False
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 10
                    ' A new 10 first stores the previous vertex with the bulge read since it.
                    ' Example: 10 0 / 20 0 / 42 1 / 10 2 / 20 0 stores (0,0) with bulge 1, then
                    ' (2,0) with bulge 0 after the loop.
                    If vx.HasValue AndAlso vy.HasValue Then
                        vratios.Add(Tuple.Create(New PointF(vx.Value, vy.Value), vBulge))
                        vBulge = 0F
                    End If
                    vx = ParseSingle(p.Value)
                    ' Clearing Y means a vertex counts as complete only after its own 20.
                    vy = Nothing
                Case 20 : vy = ParseSingle(p.Value)
                ' A 42 applies to the most recently started vertex.
                Case 42 : vBulge = ParseSingle(p.Value)
                Case 70
                    Dim lf As Integer = 0
                    If Integer.TryParse(p.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, lf) Then
                        If (lf And 1) = 1 Then isClosed = True
                    End If
                Case 8 : layerName = FixTurkishCharacters(p.Value)
            End Select
        Next

        ' The last vertex has no following 10 to flush it, so it is stored here.
        If vx.HasValue AndAlso vy.HasValue Then vratios.Add(Tuple.Create(New PointF(vx.Value, vy.Value), vBulge))
        ' A polyline with fewer than two vertices yields no entity.
        If vratios.Count < 2 Then Return Nothing
        Dim verts As New List(Of PointF)()
        ' Segment count: 4 vertices give 3 segments when open and 4 when closed.
        Dim ic As Integer = If(isClosed, vratios.Count, vratios.Count - 1)
        For m As Integer = 0 To ic - 1
            Dim p1 As PointF = vratios(m).Item1
            Dim bulge As Single = vratios(m).Item2
            ' Mod wraps the last closed segment back to vertex 0.
            Dim p2 As PointF = vratios((m + 1) Mod vratios.Count).Item1
            verts.Add(p1)
            ' Bulges of magnitude 0.0001 or less are drawn as straight segments.
            If Math.Abs(bulge) > 0.0001F Then
                AddBulgeArcPoints(verts, p1, p2, bulge)
            End If
        Next
        ' The loop adds only segment start points, so an open polyline needs its final vertex
        ' added explicitly.
        If Not isClosed Then
            verts.Add(vratios(vratios.Count - 1).Item1)
        Else
            ' Closed outlines repeat their first point so the drawn path returns to the start.
            If verts.Count >= 3 Then verts.Add(verts(0))
        End If
        If verts.Count < 2 Then Return Nothing
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New PolylineEntity(verts, False)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.IsClosed = isClosed
        Return ent
    End Function

    ''' <summary>
    ''' Appends interior points of the arc from p1 to p2 for a bulge, where the included angle is
    ''' 4·atan(bulge). p1 and p2 themselves are not added; the caller supplies them.
    ''' </summary>
    Private Shared Sub AddBulgeArcPoints(ByVal points As List(Of PointF), ByVal p1 As PointF, ByVal p2 As PointF, ByVal bulge As Single)
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim chord As Double = Math.Sqrt(dx * dx + dy * dy)
        ' Coincident endpoints have no defined arc, so nothing is added.
        If chord < 0.0001 Then Return
        ' Example: bulge 0.5 gives about 106.26 degrees; bulge 1 gives exactly a half circle.
        Dim theta As Double = 4D * Math.Atan(CDbl(bulge))
        Dim halfTheta As Double = theta / 2D
        Dim sinHT As Double = Math.Sin(halfTheta)
        ' Guards the radius division when the half angle is a multiple of pi.
        If Math.Abs(sinHT) < 0.00001 Then Return
        ' For chord 2 and bulge 0.5, sin(53.13°) = 0.8 gives radius 1.25.
        Dim radius As Double = chord / 2D / Math.Abs(sinHT)
        ' Height is the arc's distance from the chord midpoint: 0.5 × 1 = 0.5 in the example.
        Dim height As Double = Math.Abs(CDbl(bulge)) * (chord / 2D)
        ' Distance from chord midpoint to center: 1.25 − 0.5 = 0.75.
        Dim d As Double = Math.Abs(radius - height)
        Dim mx As Double = (CDbl(p1.X) + CDbl(p2.X)) / 2D
        Dim my As Double = (CDbl(p1.Y) + CDbl(p2.Y)) / 2D
        ' (ux, uy) is the unit normal to the left of the direction p1→p2; for p1 (0,0) and p2
        ' (2,0) it is (0,1).
        Dim ux As Double = -dy / chord
        Dim uy As Double = dx / chord
        Dim side As Double = If(bulge > 0F, 1D, -1D)
        ' For arcs over 180 degrees (|bulge| > 1) the center lies on the other side. Example:
        ' bulge 2 with the same chord gives center (1,−0.75) instead of (1,0.75).
        If Math.Abs(theta) > Math.PI Then side = -side
        ' Example bulge 0.5: center (1,0.75); both endpoints are 1.25 away from it.
        Dim cx As Double = mx + side * d * ux
        Dim cy2 As Double = my + side * d * uy
        ' Sweeping theta from here ends at p2: −143.13° + 106.26° = −36.87° lands on (2,0) in the
        ' example, and negative bulges sweep clockwise.
        Dim startAngle As Double = Math.Atan2(CDbl(p1.Y) - cy2, CDbl(p1.X) - cx)
        ' Steps are at most 10 degrees, with at least 4 segments: 106.26 degrees gives 11 segments
        ' and a 20-degree arc gives 4.
        Dim numSegments As Integer = Math.Max(4, CInt(Math.Ceiling(Math.Abs(theta) / (Math.PI / 18.0))))
        ' Loop runs from 1 to numSegments−1, so only interior points are emitted, e.g. 10 points
        ' for 11 segments.
        For seg As Integer = 1 To numSegments - 1
            Dim frac As Double = CDbl(seg) / CDbl(numSegments)
            Dim curAngle As Double = startAngle + theta * frac
            points.Add(New PointF(CSng(cx + radius * Math.Cos(curAngle)), CSng(cy2 + radius * Math.Sin(curAngle))))
        Next
    End Sub

    ''' <summary>
    ''' Builds a MultilineEntity from the record's vertices, its code 40 scale and its code 73
    ''' value.
    ''' </summary>
    Private Shared Function CreateMline(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As MultilineEntity
        Dim verts As New List(Of PointF)()
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim scale As Single = 1F
        Dim jst As Integer = 2
        Dim vx As System.Nullable(Of Single) = Nothing
        Dim lineWidth As Single

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 40 : scale = ParseSingle(p.Value)
                Case 73 : Integer.TryParse(p.Value, jst)
                ' 11/21 pairs supply the vertices; the X waits in vx until its Y arrives.
                Case 11, 21
                    If p.Code = 11 Then
                        vx = ParseSingle(p.Value)
                    ElseIf vx.HasValue Then
                        verts.Add(New PointF(vx.Value, ParseSingle(p.Value)))
                        vx = Nothing
                    End If
                ' A 10/20 pair also adds a point, but a 10 is accepted only when no X from an 11
                ' is waiting.
                Case 10, 20
                    If p.Code = 10 AndAlso Not vx.HasValue Then
                        vx = ParseSingle(p.Value)
                    ElseIf p.Code = 20 AndAlso vx.HasValue Then
                        verts.Add(New PointF(vx.Value, ParseSingle(p.Value)))
                        vx = Nothing
                    End If
            End Select
        Next

        If verts.Count < 2 Then Return Nothing
        ' Example: scale 20 gives width 1.0; any scale at or below 1, including 0 or negative,
        ' gives 0.05.
        lineWidth = Math.Max(scale * 0.05F, 0.05F)
        ' The code 73 value is raised to at least 2 before being passed as the constructor's third
        ' argument.
        If jst < 2 Then jst = 2
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New MultilineEntity(verts, lineWidth, jst, "Center")
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Builds a closed outline from up to four corners (10–13 with 20–23). Used for 3DFACE directly
    ''' and for SOLID and TRACE before reordering.
    ''' </summary>
    Private Shared Function CreateSolid(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As PolylineEntity
        Dim pts As New List(Of PointF)()
        Dim p1 As PointF = PointF.Empty
        Dim p2 As PointF = PointF.Empty
        Dim p3 As PointF = PointF.Empty
        Dim p4 As PointF = PointF.Empty
        Dim hasP1X, hasP2X, hasP3X, hasP4X As Boolean
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                ' Only an X code marks a corner as present; a corner given just a Y is dropped.
                Case 10 : p1 = New PointF(ParseSingle(p.Value), p1.Y) : hasP1X = True
                Case 20 : p1 = New PointF(p1.X, ParseSingle(p.Value))
                Case 11 : p2 = New PointF(ParseSingle(p.Value), p2.Y) : hasP2X = True
                Case 21 : p2 = New PointF(p2.X, ParseSingle(p.Value))
                Case 12 : p3 = New PointF(ParseSingle(p.Value), p3.Y) : hasP3X = True
                Case 22 : p3 = New PointF(p3.X, ParseSingle(p.Value))
                Case 13 : p4 = New PointF(ParseSingle(p.Value), p4.Y) : hasP4X = True
                Case 23 : p4 = New PointF(p4.X, ParseSingle(p.Value))
            End Select
        Next

        ' Corners are collected in code order 1, 2, 3, 4.
        If hasP1X Then pts.Add(p1)
        If hasP2X Then pts.Add(p2)
        If hasP3X Then pts.Add(p3)
        If hasP4X Then
            ' A fourth corner equal to the third within 0.0001 is skipped, which turns a
            ' repeated-corner quad into a triangle.
            If Math.Abs(p4.X - p3.X) > 0.0001F OrElse Math.Abs(p4.Y - p3.Y) > 0.0001F Then pts.Add(p4)
        End If

        ' Fewer than three corners cannot form an outline, so no entity is built.
        If pts.Count < 3 Then Return Nothing
        ' Repeating the first corner closes the path, giving 4 points for a triangle or 5 for a
        ' quad.
        pts.Add(pts(0))

        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New PolylineEntity(pts, False)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.IsClosed = True
        Return ent
    End Function

    ''' <summary>
    ''' Swaps the third and fourth corners so a SOLID or TRACE is outlined around its edge instead
    ''' of crossing itself.
    ''' </summary>
    Private Shared Function OrderSolidCorners(ByVal ent As PolylineEntity) As PolylineEntity
        ' SOLID and TRACE outline their four corners in 1-2-4-3 order.
        If ent IsNot Nothing AndAlso ent.Points.Count = 5 Then
            ' Only a 5-point list (four corners plus the closing point) is changed:
            ' [c1,c2,c3,c4,c1] becomes [c1,c2,c4,c3,c1]. Triangles with 4 points are left as they
            ' are.
            Dim t As PointF = ent.Points(2)
            ent.Points(2) = ent.Points(3)
            ent.Points(3) = t
        End If
        Return ent
    End Function

    ''' <summary>
    ''' Stands in for an infinite line or ray with a finite segment centered on the base point.
    ''' </summary>
    Private Shared Function CreateXLine(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As LineEntity
        Dim bp As PointF = PointF.Empty
        Dim uv As PointF = New PointF(1F, 0F)
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 10 : bp = New PointF(ParseSingle(p.Value), bp.Y)
                Case 20 : bp = New PointF(bp.X, ParseSingle(p.Value))
                Case 11 : uv = New PointF(ParseSingle(p.Value), uv.Y)
                Case 21 : uv = New PointF(uv.X, ParseSingle(p.Value))
            End Select
        Next

        ' A zero-length direction has no line to draw, so the record yields no entity.
        Dim ln As Single = CSng(Math.Sqrt(uv.X * uv.X + uv.Y * uv.Y))
        If ln < 0.0001F Then Return Nothing
        uv = New PointF(uv.X / ln, uv.Y / ln)

        ' Example: base (0,0) and direction (3,4) normalise to (0.6,0.8), giving ends
        ' (−6000,−8000) and (6000,8000).
        Dim f1 As PointF = New PointF(bp.X + uv.X * 10000.0F, bp.Y + uv.Y * 10000.0F)
        Dim f2 As PointF = New PointF(bp.X - uv.X * 10000.0F, bp.Y - uv.Y * 10000.0F)

        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New LineEntity(f2, f1)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Missing 10/20 place the point at the origin; color, line type and weight follow the same
    ''' rules as the other builders.
    ''' </summary>
    Private Shared Function CreatePoint(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As PointEntity
        Dim pos As PointF = PointF.Empty
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : pos = New PointF(ParseSingle(p.Value), pos.Y)
                Case 20 : pos = New PointF(pos.X, ParseSingle(p.Value))
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next

        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New PointEntity(pos)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Prefers the dimension's stored block geometry when code 2 names a defined, non-empty block.
    ''' Otherwise it builds a LinearDimensionEntity from the definition points 13 and 14.
    ''' </summary>
    Private Shared Function CreateDimensionFallback(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String), ByVal blockDefs As Dictionary(Of String, List(Of Entity))) As Entity
        Dim p13 As PointF = PointF.Empty
        Dim p14 As PointF = PointF.Empty
        Dim pDefAlign As PointF = PointF.Empty
        Dim pTextMid As PointF = PointF.Empty
        Dim hasP13X As Boolean = False
        Dim hasP14X As Boolean = False
        Dim hasDefAlign As Boolean = False

        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim txtHt As Single = 0.25F
        Dim dimType As Integer = 0
        Dim rawValue As System.Nullable(Of Single) = Nothing
        Dim txtOverride As String = Nothing
        Dim dimBlockName As String = Nothing

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                ' Code 2 names the block that holds this dimension's drawn geometry.
                Case 2 : dimBlockName = FixTurkishCharacters(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 70 : Integer.TryParse(p.Value, dimType)
                ' The 10/20 point is used only to derive which side of the measured segment the
                ' dimension line sits on.
                Case 10 : pDefAlign = New PointF(ParseSingle(p.Value), pDefAlign.Y) : hasDefAlign = True
                Case 20 : pDefAlign = New PointF(pDefAlign.X, ParseSingle(p.Value))
                Case 11 : pTextMid = New PointF(ParseSingle(p.Value), pTextMid.Y)
                Case 21 : pTextMid = New PointF(pTextMid.X, ParseSingle(p.Value))
                ' Both 13 and 14 X values are required for the geometric fallback; missing Y
                ' values stay 0.
                Case 13 : p13 = New PointF(ParseSingle(p.Value), p13.Y) : hasP13X = True
                Case 23 : p13 = New PointF(p13.X, ParseSingle(p.Value))
                Case 14 : p14 = New PointF(ParseSingle(p.Value), p14.Y) : hasP14X = True
                Case 24 : p14 = New PointF(p14.X, ParseSingle(p.Value))
                Case 40 : txtHt = ParseSingle(p.Value)
                ' The measurement is kept only as text; it is not recomputed from the points.
                Case 42 : rawValue = ParseSingle(p.Value)
                Case 1
                    ' An empty code 1 leaves any earlier override in place.
                    If Not String.IsNullOrEmpty(p.Value) Then txtOverride = FixTurkishCharacters(p.Value)
            End Select
        Next

        Dim ec As String = ResolveEntityColor(tc, tcCode)
        ' A block-backed dimension keeps its drawn appearance instead of the simplified fallback.
        If Not String.IsNullOrEmpty(dimBlockName) AndAlso blockDefs IsNot Nothing AndAlso blockDefs.ContainsKey(dimBlockName) Then
            Dim layer = GetOrCreateLayer(layerName, layerManager)
            Dim blockEnt As New BlockEntity()
            blockEnt.BlockName = dimBlockName
            ' Clones are added unchanged at origin, scale 1 and rotation 0, so the block's stored
            ' coordinates are used as they are.
            blockEnt.InsertionPoint = New PointF(0F, 0F)
            blockEnt.ScaleX = 1F
            blockEnt.ScaleY = 1F
            blockEnt.Rotation = 0F
            blockEnt.Layer = layer.Name
            blockEnt.Color = ec
            blockEnt.LineType = ConvertDxfLineType(lt)
            blockEnt.LineWeight = GetLineWeightFromDxfCode(lwCode)
            blockEnt.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
            For Each ent As Entity In blockDefs(dimBlockName)
                Dim clone As Entity = ent.Clone()
                If clone IsNot Nothing Then blockEnt.Entities.Add(clone)
            Next
            ' A block with no clonable entities falls through to the geometric fallback.
            If blockEnt.Entities.Count > 0 Then Return blockEnt
        End If

        ' Without both endpoints there is nothing to measure, so the record yields no entity.
        If Not hasP13X OrElse Not hasP14X Then Return Nothing
        Dim ts As String = Nothing
        ' Example: 12.3456 becomes "12.35" with invariant formatting; zero or negative
        ' measurements give no text from this line.
        If rawValue.HasValue AndAlso rawValue.Value > 0.0F Then ts = rawValue.Value.ToString("F2", CultureInfo.InvariantCulture)
        ' A non-empty code 1 override always wins over the formatted measurement.
        If Not String.IsNullOrEmpty(txtOverride) Then ts = txtOverride
        Dim mx As Single = (p13.X + p14.X) / 2.0F
        Dim my As Single = (p13.Y + p14.Y) / 2.0F
        Dim off As Single = 0.15F
        ' Without a 10 point the offset stays at 0.15.
        If hasDefAlign Then
            Dim dx As Single = p14.X - p13.X
            Dim dy As Single = p14.Y - p13.Y
            Dim ln As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
            If ln > 0.0001F Then
                Dim nx As Single = -dy / ln
                Dim ny As Single = dx / ln
                ' Signed distance of the 10 point from the midpoint along the left normal.
                ' Example: 13 (0,0), 14 (10,0), 10 (0,5) give midpoint (5,0), normal (0,1) and
                ' offset 5.
                off = (pDefAlign.X - mx) * nx + (pDefAlign.Y - my) * ny
                ' An offset this close to zero would put the dimension line on the measured
                ' segment, so 0.15 is used instead.
                If Math.Abs(off) < 0.001F Then off = 0.15F
            End If
        End If
        Dim layer2 = GetOrCreateLayer(layerName, layerManager)
        Dim [dim] As New LinearDimensionEntity(p13, p14)
        [dim].Layer = layer2.Name
        [dim].Color = ec
        [dim].LineType = ConvertDxfLineType(lt)
        [dim].LineWeight = GetLineWeightFromDxfCode(lwCode)
        [dim].LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ' Always shown as "aligned", regardless of the code 70 value.
        [dim].DimensionLineOffset = off
        [dim].DimensionOrientation = "aligned"
        [dim].TextHeight = If(txtHt > 0.001F, txtHt, 0.25F)
        [dim].TextOverride = ts
        Return [dim]
    End Function

    ''' <summary>
    ''' Draws a LEADER as an open polyline through its 10/20 vertices; arrowheads and annotation
    ''' links are not read.
    ''' </summary>
    Private Shared Function CreateLeaderFallback(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As Entity
        Dim verts As New List(Of PointF)()
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim vx As System.Nullable(Of Single) = Nothing

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                ' A new 10 before its 20 replaces the pending X, so only complete pairs become
                ' vertices.
                Case 10 : vx = ParseSingle(p.Value)
                Case 20
                    If vx.HasValue Then
                        verts.Add(New PointF(vx.Value, ParseSingle(p.Value)))
                        vx = Nothing
                    End If
            End Select
        Next

        If verts.Count < 2 Then Return Nothing
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New PolylineEntity(verts, False)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Turns ATTDEF and ATTRIB records into plain bottom-left text at the 10/20 point.
    ''' </summary>
    Private Shared Function CreateAttribText(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String)) As TextEntity
        Dim pos As PointF = PointF.Empty
        Dim ht As Single = 0.25F
        Dim txt As String = ""
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim styleName As String = "STANDARD"
        Dim rot As Single = 0.0F

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : pos = New PointF(ParseSingle(p.Value), pos.Y)
                Case 20 : pos = New PointF(pos.X, ParseSingle(p.Value))
                Case 40 : ht = ParseSingle(p.Value)
                Case 1 : txt = FixTurkishCharacters(p.Value)
                ' The tag from code 2 is used only while no text has been read. A later non-empty
                ' code 1 replaces it, and an empty code 1 leaves the tag showing.
                Case 2 : If String.IsNullOrEmpty(txt) Then txt = FixTurkishCharacters(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 7 : styleName = FixTurkishCharacters(p.Value)
                Case 50 : rot = ParseSingle(p.Value)
            End Select
        Next

        ' An attribute with neither value nor tag yields no entity.
        If String.IsNullOrEmpty(txt) Then Return Nothing
        Dim dxfFont As String = Nothing
        If textStyles IsNot Nothing AndAlso textStyles.ContainsKey(styleName) Then dxfFont = textStyles(styleName)
        Dim dotNetFamily As String = MapDxfFontToDotNet(dxfFont)
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New TextEntity(pos, txt)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.TextHeight = If(ht > 0.001F, ht, 0.25F)
        ent.FontFamily = dotNetFamily
        ent.Rotation = rot
        ' Alignment codes 72/73 and the 11/21 point are not read; every attribute is placed by its
        ' insertion point.
        ent.Alignment = TextEntity.TextAlignment.BottomLeft
        Return ent
    End Function

    ''' <summary>
    ''' Builds an arc with angles normalised to [0,360). Missing radius or angles default to 10 and
    ''' 0..90.
    ''' </summary>
    Private Shared Function CreateArc(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As ArcEntity
        Dim cx As Single = 0F, cy As Single = 0F
        Dim rad As Single = 10F
        Dim sa As Single = 0F, ea As Single = 90F
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : cx = ParseSingle(p.Value)
                Case 20 : cy = ParseSingle(p.Value)
                Case 40 : rad = ParseSingle(p.Value)
                Case 50 : sa = ParseSingle(p.Value)
                Case 51 : ea = ParseSingle(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next
        ' Example: −90 becomes 270 and 450 becomes 90.
        Dim nsa As Single = NormalizeAngle(sa)
        Dim nea As Single = NormalizeAngle(ea)
        ' When the start and end angles normalise to within 0.01 degrees of each other, the end is
        ' set 0.1 degrees past the start so the two are never equal.
        If Math.Abs(nsa - nea) < 0.01F Then nea = nsa + 0.1F
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New ArcEntity(New PointF(cx, cy), rad, nsa, nea)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Missing radius defaults to 10 and a missing center to the origin.
    ''' </summary>
    Private Shared Function CreateCircle(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As CircleEntity
        Dim cx As Single = 0F, cy As Single = 0F
        Dim rad As Single = 10F
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : cx = ParseSingle(p.Value)
                Case 20 : cy = ParseSingle(p.Value)
                Case 40 : rad = ParseSingle(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New CircleEntity(New PointF(cx, cy), rad)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Builds single-line TEXT. When no code 40 is present the height is 2; when no code 1 is
    ''' present the text is "Text".
    ''' </summary>
    Private Shared Function CreateText(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String)) As TextEntity
        Dim ix As Single = 0F, iy As Single = 0F
        Dim ht As Single = 2F
        Dim ax As Single = 0F, ay As Single = 0F
        Dim hasA As Boolean = False
        Dim txt As String = "Text"
        Dim layerName As String = "0"
        Dim rot As Single = 0.0F
        Dim hj As Integer = 0
        Dim vj As Integer = 0
        Dim styleName As String = "STANDARD"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : ix = ParseSingle(p.Value)
                Case 20 : iy = ParseSingle(p.Value)
                ' Either alignment coordinate marks the alignment point as present.
                Case 11 : ax = ParseSingle(p.Value) : hasA = True
                Case 21 : ay = ParseSingle(p.Value) : hasA = True
                Case 40 : ht = ParseSingle(p.Value)
                Case 1 : txt = FixTurkishCharacters(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 7 : styleName = FixTurkishCharacters(p.Value)
                ' Because txt starts as "Text", code 3 takes effect only after an empty code 1 has
                ' cleared it.
                Case 3 : If String.IsNullOrEmpty(txt) Then txt = FixTurkishCharacters(p.Value)
                Case 50 : rot = ParseSingle(p.Value)
                Case 72 : Integer.TryParse(p.Value, hj)
                Case 73 : Integer.TryParse(p.Value, vj)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next

        Dim dxfFont As String = Nothing
        If textStyles IsNot Nothing AndAlso textStyles.ContainsKey(styleName) Then dxfFont = textStyles(styleName)
        Dim dotNetFamily As String = MapDxfFontToDotNet(dxfFont)
        rot = NormalizeAngle(rot)
        ' Paragraph codes \P and \p become line breaks, and grouping braces are removed from the
        ' displayed text.
        If txt IsNot Nothing Then txt = txt.Replace("\P", Environment.NewLine).Replace("\p", Environment.NewLine).Replace("{", "").Replace("}", "")
        Dim al As TextEntity.TextAlignment = MapDxfAlignment(hj, vj, hasA)
        ' The alignment point replaces the insertion point only for justified text. Example: code
        ' 72 = 1 with 11/21 present places BottomCenter text at (ax, ay).
        Dim ua As Boolean = hasA AndAlso (hj <> 0 OrElse vj <> 0)
        Dim px As Single = If(ua, ax, ix)
        Dim py As Single = If(ua, ay, iy)
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New TextEntity(New PointF(px, py), txt)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.TextHeight = ht
        ent.Rotation = rot
        ent.FontFamily = dotNetFamily
        ent.Alignment = al
        Return ent
    End Function

    ''' <summary>
    ''' Builds a HATCH from the 10/20 vertices of its boundary loops plus pattern name, scale and
    ''' angle.
    ''' </summary>
    Private Shared Function CreateHatch(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As HatchEntity
        Dim loops As New List(Of List(Of PointF))()
        Dim cl As List(Of PointF) = Nothing
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        ' Defaults used when the record lacks codes 2, 41 or 52.
        Dim pat As String = "LINE45"
        Dim pScale As Single = 1.0F
        Dim pAngle As Single = 45.0F
        Dim px As System.Nullable(Of Single) = Nothing
        Dim scanningBoundary As Boolean = False

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
                Case 2 : If Not String.IsNullOrEmpty(p.Value) Then pat = FixTurkishCharacters(p.Value)
                ' Scale and angle are read only outside boundary data, so edge values with the
                ' same codes do not replace them.
                Case 41 : If Not scanningBoundary Then pScale = ParseSingle(p.Value)
                Case 52 : If Not scanningBoundary Then pAngle = ParseSingle(p.Value)
                ' Each 92 starts a new loop and stores the previous one only if it has at least
                ' three points.
                Case 92
                    If cl IsNot Nothing Then
                        If cl.Count >= 3 Then loops.Add(cl)
                    End If
                    cl = New List(Of PointF)()
                    scanningBoundary = True
                    px = Nothing
                ' These codes follow the boundary data. Ending the scan here keeps a seed point's
                ' 10/20 after code 98 from becoming a boundary vertex.
                Case 75, 76, 77, 78, 98
                    If cl IsNot Nothing AndAlso cl.Count >= 3 Then loops.Add(cl) : cl = Nothing
                    scanningBoundary = False
                ' Coordinates outside a loop are ignored.
                Case 10
                    If scanningBoundary AndAlso cl IsNot Nothing Then
                        px = ParseSingle(p.Value)
                    End If
                Case 20
                    If px.HasValue AndAlso scanningBoundary AndAlso cl IsNot Nothing Then
                        cl.Add(New PointF(px.Value, ParseSingle(p.Value)))
                        px = Nothing
                    End If
            End Select
        Next

        ' The last loop has no following 92 or 75 to flush it when the record ends inside boundary
        ' data.
        If cl IsNot Nothing AndAlso cl.Count >= 3 Then loops.Add(cl)
        ' A hatch without any loop of three or more points yields no entity.
        If loops.Count = 0 Then Return Nothing
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New HatchEntity(loops)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.HatchPattern = pat
        ' Scales at or below 0.001 fall back to 1 so the pattern spacing stays positive.
        ent.PatternScale = If(pScale > 0.001F, pScale, 1.0F)
        ent.PatternAngle = pAngle
        Return ent
    End Function

    ''' <summary>
    ''' Maps TEXT justification codes 72 and 73 to a TextAlignment.
    ''' </summary>
    Private Shared Function MapDxfAlignment(ByVal hJust As Integer, ByVal vJust As Integer, ByVal hasAlignPt As Boolean) As TextEntity.TextAlignment
        ' Unjustified text, or text with no alignment point, is bottom-left at its insertion
        ' point.
        If Not hasAlignPt OrElse (hJust = 0 AndAlso vJust = 0) Then Return TextEntity.TextAlignment.BottomLeft
        ' Horizontal codes 3 and 5 are treated as left; any value other than 1 or 2, such as 4,
        ' also ends in the left column below.
        Dim hAlign As Integer = If(hJust = 3 OrElse hJust = 5, 0, hJust)
        ' Vertical 3 is the top row and 2 the middle row; 0, 1 and any other value fall to the
        ' bottom row.
        Select Case vJust
            Case 3
                Select Case hAlign
                    Case 1 : Return TextEntity.TextAlignment.TopCenter
                    Case 2 : Return TextEntity.TextAlignment.TopRight
                    Case Else : Return TextEntity.TextAlignment.TopLeft
                End Select
            Case 2
                Select Case hAlign
                    Case 1 : Return TextEntity.TextAlignment.MiddleCenter
                    Case 2 : Return TextEntity.TextAlignment.MiddleRight
                    Case Else : Return TextEntity.TextAlignment.MiddleLeft
                End Select
            Case Else
                Select Case hAlign
                    Case 1 : Return TextEntity.TextAlignment.BottomCenter
                    Case 2 : Return TextEntity.TextAlignment.BottomRight
                    Case Else : Return TextEntity.TextAlignment.BottomLeft
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Builds an ellipse from center, major-axis vector, axis ratio and start/end parameters.
    ''' Missing values give a full ellipse with major axis (10,0) and ratio 0.5.
    ''' </summary>
    Private Shared Function CreateEllipse(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager) As EllipseEntity
        Dim cx As Single = 0F, cy As Single = 0F
        Dim mx As Single = 10F, my As Single = 0F
        Dim rr As Single = 0.5F
        Dim sp As Double = 0.0
        Dim ep As Double = Math.PI * 2
        Dim layerName As String = "0"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : cx = ParseSingle(p.Value)
                Case 20 : cy = ParseSingle(p.Value)
                ' 11/21 is the major axis relative to the center; it is made absolute when the
                ' entity is constructed.
                Case 11 : mx = ParseSingle(p.Value)
                Case 21 : my = ParseSingle(p.Value)
                Case 40 : rr = ParseSingle(p.Value)
                Case 41 : sp = ParseSingle(p.Value)
                Case 42 : ep = ParseSingle(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next
        ' Parameters are radians converted to degrees and normalised, e.g. π/2 becomes 90.
        Dim snd As Single = NormalizeAngle(CSng(sp * 180.0 / Math.PI))
        Dim end2 As Single = NormalizeAngle(CSng(ep * 180.0 / Math.PI))
        ' A span of a full turn would normalise both ends to 0, so it is forced to 0..360.
        If Math.Abs(ep - sp) >= (Math.PI * 2 - 0.001) Then
            snd = 0.0F
            end2 = 360.0F
        End If
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        ' Example: center (5,5) with axis (10,0) gives an absolute axis end of (15,5).
        Dim ent As New EllipseEntity(New PointF(cx, cy), New PointF(cx + mx, cy + my), rr, snd, end2)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        Return ent
    End Function

    ''' <summary>
    ''' Turns one collected LAYER record into a Layer and registers it unless a layer with that name
    ''' already exists.
    ''' </summary>
    Private Shared Sub CreateLayerFromData(ByVal data As Dictionary(Of Integer, String), ByVal layerManager As LayerManager)
        Try
            ' A record without a name gets "Layer_" plus the first eight characters of a new GUID
            ' string, so each such record gets a distinct name.
            Dim layerName As String = If(data.ContainsKey(2), data(2), "Layer_" & Guid.NewGuid().ToString().Substring(0, 8))
            Dim name As String = FixTurkishCharacters(layerName)
            ' Missing color and line type default to index 7 and CONTINUOUS.
            Dim dxfColorCode As String = If(data.ContainsKey(62), data(62), "7")
            Dim dxfLineType As String = If(data.ContainsKey(6), data(6), "CONTINUOUS")
            Dim dxfLineWeightCode As Integer = -3
            If data.ContainsKey(370) Then Integer.TryParse(data(370), dxfLineWeightCode)
            Dim layerColor As Color = GetColorFromDxfCode(dxfColorCode)
            ' A parsable, non-negative true color replaces the index color.
            If data.ContainsKey(420) Then
                Dim tc As Integer
                If Integer.TryParse(data(420), tc) Then
                    If tc >= 0 Then layerColor = Color.FromArgb((tc >> 16) And &HFF, (tc >> 8) And &HFF, tc And &HFF)
                End If
            End If
            Dim lineWeight As Single = GetLineWeightFromDxfCode(dxfLineWeightCode)
            Dim lineType As String = ConvertDxfLineType(dxfLineType)
            ' Existing layers, for example one named "0" created before the import, keep their
            ' settings. Any exception here is swallowed and the record is skipped.
            If layerManager.GetLayerByName(name) Is Nothing Then
                layerManager.AddLayer(New Layer(name, layerColor, lineWeight, lineType))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resolves an entity's layer by name, registering a black 0.25 "Solid" layer for names the
    ''' tables did not declare.
    ''' </summary>
    Private Shared Function GetOrCreateLayer(ByVal layerName As String, ByVal layerManager As LayerManager) As Layer
        ' Without a manager a fresh layer is returned each time and never registered; only its
        ' Name reaches the entity.
        If layerManager Is Nothing Then Return New Layer(layerName, Color.Black, 0.25F, "Solid")
        Dim layer As Layer = layerManager.GetLayerByName(layerName)
        If layer IsNot Nothing Then Return layer
        ' Registering immediately means later entities on the same undeclared layer reuse this
        ' object.
        Dim newLayer As Layer = New Layer(layerName, Color.Black, 0.25F, "Solid")
        layerManager.AddLayer(newLayer)
        Return newLayer
    End Function

    ''' <summary>
    ''' Maps a layer's index color string to a System.Drawing color. Entity colors use
    ''' AciToColorName instead, so the two paths give different values for indexes 10–249.
    ''' </summary>
    Private Shared Function GetColorFromDxfCode(ByVal colorCode As String) As Color
        Dim code As Integer
        If Integer.TryParse(colorCode, code) Then
            ' Negative indexes map like their positive values.
            code = Math.Abs(code)
            Select Case code
                Case 1 : Return Color.Red
                Case 2 : Return Color.Yellow
                Case 3 : Return Color.Green
                Case 4 : Return Color.Cyan
                Case 5 : Return Color.Blue
                Case 6 : Return Color.Magenta
                Case 7 : Return Color.White
                Case 8 : Return Color.Gray
                Case 9 : Return Color.LightGray
                ' Indexes 10–249 are delegated to GetColorFromIndex.
                Case 10 To 249 : Return GetColorFromIndex(code)
                ' 0, 250 and above, and unparsable strings all give black.
                Case Else : Return Color.Black
            End Select
        Else
            Return Color.Black
        End If
    End Function

    ''' <summary>
    ''' Converts a code 370 value in hundredths of a millimetre to millimetres, e.g. 35 gives 0.35.
    ''' </summary>
    Private Shared Function GetLineWeightFromDxfCode(ByVal code As Integer) As Single
        Select Case code
            ' The three negative codes give 0. Whether the entity follows its layer is carried
            ' separately by each builder's LineWeightIsByLayer flag.
            Case -3, -2, -1 : Return 0.0F
            Case 5 : Return 0.05F
            Case 9 : Return 0.09F
            Case 13 : Return 0.13F
            Case 15 : Return 0.15F
            Case 18 : Return 0.18F
            Case 20 : Return 0.2F
            Case 25 : Return 0.25F
            Case 30 : Return 0.3F
            Case 35 : Return 0.35F
            Case 40 : Return 0.4F
            Case 50 : Return 0.5F
            Case 53 : Return 0.53F
            Case 60 : Return 0.6F
            Case 70 : Return 0.7F
            Case 80 : Return 0.8F
            Case 90 : Return 0.9F
            Case 100 : Return 1.0F
            Case 106 : Return 1.06F
            Case 120 : Return 1.2F
            Case 140 : Return 1.4F
            Case 158 : Return 1.58F
            Case 200 : Return 2.0F
            ' Any code not in the list, such as 33, gives 0.25.
            Case Else : Return 0.25F
        End Select
    End Function

    ''' <summary>
    ''' Maps a DXF line type name, case-insensitively, to the program's line-type string.
    ''' </summary>
    Private Shared Function ConvertDxfLineType(ByVal dxfLineType As String) As String
        ' An empty or missing name is treated as by-layer.
        If String.IsNullOrEmpty(dxfLineType) Then Return "ByLayer"
        Select Case dxfLineType.ToUpperInvariant()
            Case "BYLAYER" : Return "ByLayer"
            Case "BYBLOCK" : Return "ByBlock"
            Case "CONTINUOUS", "SOLID" : Return "Solid"
            Case "DASHED", "HIDDEN" : Return "Dash"
            Case "DOTTED", "DOT" : Return "Dot"
            Case "DASHDOT", "DASHDOTX2" : Return "DashDot"
            Case "DASHDOTDOT" : Return "DashDotDot"
            ' Unknown names, including custom line types, are drawn solid.
            Case Else : Return "Solid"
        End Select
    End Function

    ''' <summary>
    ''' Gives a color for an index: 0–15 come from the fixed table, and anything else is computed
    ''' from the index.
    ''' </summary>
    Private Shared Function GetColorFromIndex(ByVal index As Integer) As Color
        Dim standardColors() As Color = {
            Color.Black, Color.Red, Color.Yellow, Color.Green,
            Color.Cyan, Color.Blue, Color.Magenta, Color.White,
            Color.Gray, Color.LightGray,
            Color.DarkRed, Color.DarkGreen, Color.DarkBlue,
            Color.DarkCyan, Color.DarkMagenta, Color.DarkGray
        }
        ' Called with 10–249 from GetColorFromDxfCode, so only 10–15 reach the table here (DarkRed
        ' through DarkGray).
        If index >= 0 AndAlso index < standardColors.Length Then Return standardColors(index)
        ' Multiplication runs before Mod, so index 20 gives (740 Mod 255, 1340 Mod 255, 1940 Mod
        ' 255) = (230, 65, 155).
        Return Color.FromArgb(index * 37 Mod 255, index * 67 Mod 255, index * 97 Mod 255)
    End Function

    ''' <summary>
    ''' Parses a coordinate or size with invariant culture, so "1.5" reads correctly even when the
    ''' system uses a decimal comma.
    ''' </summary>
    Private Shared Function ParseSingle(ByVal v As String) As Single
        Dim r As Single
        ' Unparsable text becomes 0 instead of raising.
        If Single.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, r) Then Return r
        Return 0F
    End Function

    ''' <summary>
    ''' Maps any angle in degrees to [0,360): 450 gives 90, −90 gives 270 and 360 gives 0.
    ''' </summary>
    Private Shared Function NormalizeAngle(ByVal angle As Single) As Single
        ' VB's Mod keeps the sign of the dividend, so a negative remainder needs the correction
        ' below.
        angle = angle Mod 360F
        If angle < 0F Then angle += 360F
        Return angle
    End Function

    ''' <summary>
    ''' Replaces the DXF \U+ escapes for the listed Turkish letters, and the %% control codes, with
    ''' the characters written in each replacement.
    ''' </summary>
    Private Shared Function FixTurkishCharacters(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then Return input
        ' String.Replace is case-sensitive: only "\U+" followed by the hex digits exactly as
        ' written here is converted.
        input = input.Replace("\U+015F", "ş").Replace("\U+015E", "Ş")
        input = input.Replace("\U+011F", "ğ").Replace("\U+011E", "Ğ")
        input = input.Replace("\U+0131", "ı").Replace("\U+0130", "İ")
        input = input.Replace("\U+00FC", "ü").Replace("\U+00DC", "Ü")
        input = input.Replace("\U+00F6", "ö").Replace("\U+00D6", "Ö")
        input = input.Replace("\U+00E7", "ç").Replace("\U+00C7", "Ç")
        ' "%%%" is handled before the other %% codes, e.g. "100%%%" becomes "100%".
        input = input.Replace("%%%", "%")
        ' Upper- and lower-case forms of each %% code map to the same character.
        input = input.Replace("%%d", "°").Replace("%%D", "°")
        input = input.Replace("%%p", "±").Replace("%%P", "±")
        input = input.Replace("%%c", "Ø").Replace("%%C", "Ø")
        Return input
    End Function

    ''' <summary>
    ''' Turns an index color into a name string: 0 and 256 become the "ByBlock" and "ByLayer"
    ''' markers, and 1–9 become color names.
    ''' </summary>
    Private Shared Function AciToColorName(ByVal aci As Integer) As String
        Select Case aci
            Case 0 : Return "ByBlock"
            Case 256 : Return "ByLayer"
            Case 1 : Return "Red"
            Case 2 : Return "Yellow"
            Case 3 : Return "Green"
            Case 4 : Return "Cyan"
            Case 5 : Return "Blue"
            Case 6 : Return "Magenta"
            Case 7 : Return "White"
            Case 8 : Return "Gray"
            Case 9 : Return Color.LightGray.Name
        End Select
        ' Every other index, including 10–255, goes to AciToHtmlColor.
        Return AciToHtmlColor(aci)
    End Function

    ''' <summary>
    ''' Produces a "#RRGGBB" string for indexes 10–249 from a 24-row table and a brightness step.
    ''' </summary>
    Private Shared Function AciToHtmlColor(ByVal aci As Integer) As String
        If aci >= 10 AndAlso aci <= 249 Then
            ' Each group of ten indexes shares one table row, and the position within the group
            ' sets the brightness. Example: 249 gives group 23 and position 9.
            Dim group As Integer = (aci - 10) \ 10
            Dim within As Integer = (aci - 10) Mod 10
            Dim ar(,) As Integer = {
                {255, 0, 0}, {255, 63, 0}, {255, 127, 0}, {255, 191, 0}, {255, 255, 0},
                {191, 255, 0}, {127, 255, 0}, {63, 255, 0}, {0, 255, 0}, {0, 255, 63},
                {0, 255, 127}, {0, 255, 191}, {0, 255, 255}, {0, 191, 255}, {0, 127, 255},
                {0, 63, 255}, {0, 0, 255}, {63, 0, 255}, {127, 0, 255}, {191, 0, 255},
                {255, 0, 255}, {255, 0, 191}, {255, 0, 127}, {255, 0, 63}}
            ' Brightness runs from 0.4 up to 0.94 in steps of 0.06. Example: index 10 gives
            ' (255×0.4, 0, 0) = "#660000", and 249 gives "#F0003B".
            Dim bf As Single = 0.4F + within * 0.06F
            Dim r As Integer = Math.Min(255, CInt(ar(group, 0) * bf))
            Dim g As Integer = Math.Min(255, CInt(ar(group, 1) * bf))
            Dim b As Integer = Math.Min(255, CInt(ar(group, 2) * bf))
            Return "#" & r.ToString("X2") & g.ToString("X2") & b.ToString("X2")
        End If
        ' Indexes outside 10–249 that reach here, such as 250–255, give mid gray.
        Return "#808080"
    End Function

    ''' <summary>
    ''' Shifts an entity by a fixed vector without scaling or rotating it. The block scanner uses
    ''' this to make definitions relative to their base point.
    ''' </summary>
    Private Shared Sub OffsetEntity(ByVal ent As Entity, ByVal offset As PointF)
        If ent Is Nothing Then Return
        If TypeOf ent Is LineEntity Then
            Dim l As LineEntity = DirectCast(ent, LineEntity)
            l.StartPoint = New PointF(l.StartPoint.X + offset.X, l.StartPoint.Y + offset.Y)
            l.EndPoint = New PointF(l.EndPoint.X + offset.X, l.EndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c As CircleEntity = DirectCast(ent, CircleEntity)
            c.CenterPoint = New PointF(c.CenterPoint.X + offset.X, c.CenterPoint.Y + offset.Y)
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim p As PolylineEntity = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To p.Points.Count - 1
                p.Points(i) = New PointF(p.Points(i).X + offset.X, p.Points(i).Y + offset.Y)
            Next
        ElseIf TypeOf ent Is TextEntity Then
            Dim t As TextEntity = DirectCast(ent, TextEntity)
            t.Position = New PointF(t.Position.X + offset.X, t.Position.Y + offset.Y)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a As ArcEntity = DirectCast(ent, ArcEntity)
            a.CenterPoint = New PointF(a.CenterPoint.X + offset.X, a.CenterPoint.Y + offset.Y)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim e As EllipseEntity = DirectCast(ent, EllipseEntity)
            e.CenterPoint = New PointF(e.CenterPoint.X + offset.X, e.CenterPoint.Y + offset.Y)
            ' The major-axis end is stored as an absolute point, so it moves with the center.
            e.MajorAxisEndPoint = New PointF(e.MajorAxisEndPoint.X + offset.X, e.MajorAxisEndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim s As SplineEntity = DirectCast(ent, SplineEntity)
            For i As Integer = 0 To s.ControlPoints.Count - 1
                s.ControlPoints(i) = New PointF(s.ControlPoints(i).X + offset.X, s.ControlPoints(i).Y + offset.Y)
            Next
        ElseIf TypeOf ent Is PointEntity Then
            Dim pt As PointEntity = DirectCast(ent, PointEntity)
            pt.Position = New PointF(pt.Position.X + offset.X, pt.Position.Y + offset.Y)
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h As HatchEntity = DirectCast(ent, HatchEntity)
            ' Uses the loops when present and falls back to the flat boundary point list
            ' otherwise.
            If h.BoundaryLoops IsNot Nothing AndAlso h.BoundaryLoops.Count > 0 Then
                For Each loop2 In h.BoundaryLoops
                    For i As Integer = 0 To loop2.Count - 1
                        loop2(i) = New PointF(loop2(i).X + offset.X, loop2(i).Y + offset.Y)
                    Next
                Next
            Else
                For i As Integer = 0 To h.BoundaryPoints.Count - 1
                    h.BoundaryPoints(i) = New PointF(h.BoundaryPoints(i).X + offset.X, h.BoundaryPoints(i).Y + offset.Y)
                Next
            End If
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rc As RectangleEntity = DirectCast(ent, RectangleEntity)
            ' Only the corner moves; width and height are kept.
            rc.WorldRect = New RectangleF(rc.WorldRect.X + offset.X, rc.WorldRect.Y + offset.Y, rc.WorldRect.Width, rc.WorldRect.Height)
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml As MultilineEntity = DirectCast(ent, MultilineEntity)
            For i As Integer = 0 To ml.Points.Count - 1
                ml.Points(i) = New PointF(ml.Points(i).X + offset.X, ml.Points(i).Y + offset.Y)
            Next
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld As LinearDimensionEntity = DirectCast(ent, LinearDimensionEntity)
            ld.StartPoint = New PointF(ld.StartPoint.X + offset.X, ld.StartPoint.Y + offset.Y)
            ld.EndPoint = New PointF(ld.EndPoint.X + offset.X, ld.EndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad As AlignedDimensionEntity = DirectCast(ent, AlignedDimensionEntity)
            ad.ScreenStart = New PointF(ad.ScreenStart.X + offset.X, ad.ScreenStart.Y + offset.Y)
            ad.ScreenEnd = New PointF(ad.ScreenEnd.X + offset.X, ad.ScreenEnd.Y + offset.Y)
        ElseIf TypeOf ent Is BlockEntity Then
            Dim blk As BlockEntity = DirectCast(ent, BlockEntity)
            ' Children of a nested block are shifted as well, so the nested block stays consistent
            ' with its insertion point.
            blk.InsertionPoint = New PointF(blk.InsertionPoint.X + offset.X, blk.InsertionPoint.Y + offset.Y)
            If blk.Entities IsNot Nothing Then
                For Each childEnt As Entity In blk.Entities
                    OffsetEntity(childEnt, offset)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys are case-insensitive; most names appear with and without ".shx" because
    ''' MapDxfFontToDotNet strips only ".ttf".
    ''' </summary>
    Private Shared ReadOnly FontMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"romans", "Times New Roman"}, {"romans.shx", "Times New Roman"},
        {"romand", "Times New Roman"}, {"romant", "Times New Roman"},
        {"txt", "Arial"}, {"txt.shx", "Arial"},
        {"simplex", "Arial"}, {"simplex.shx", "Arial"},
        {"complex", "Times New Roman"}, {"complex.shx", "Times New Roman"},
        {"isocp", "Arial"}, {"isocp.shx", "Arial"},
        {"isocp2", "Arial"}, {"isocp3", "Arial"},
        {"italic", "Arial Italic"}, {"italic.shx", "Arial Italic"},
        {"gothic", "Arial"}, {"gothic.shx", "Arial"},
        {"script", "Script"}, {"script.shx", "Script"}}

    ''' <summary>
    ''' Chooses the font family name used for text entities from a DXF font string.
    ''' </summary>
    Private Shared Function MapDxfFontToDotNet(ByVal dxfFont As String) As String
        ' A missing font, which is the case for every style not in the STYLE table, gives "Arial".
        If String.IsNullOrEmpty(dxfFont) Then Return "Arial"
        Dim t As String = dxfFont.Trim()
        ' Example: "Arial.TTF" becomes "Arial", while "isocp2.shx" keeps its extension and matches
        ' no key.
        If t.ToLowerInvariant().EndsWith(".ttf") Then t = t.Substring(0, t.Length - 4)
        If FontMap.ContainsKey(t) Then Return FontMap(t)
        ' Unmapped names are used as they stand, e.g. "isocp2.shx" is returned unchanged.
        Return t
    End Function

    ''' <summary>
    ''' Builds MText from its text pieces, stripping inline formatting codes and taking a font from
    ''' an inline \f code when one is present.
    ''' </summary>
    Private Shared Function CreateMText(ByVal pairs As List(Of DxfPair), ByVal s As Integer, ByVal e As Integer, ByVal layerManager As LayerManager, ByVal textStyles As Dictionary(Of String, String)) As MTextEntity
        Dim ix As Single = 0F, iy As Single = 0F
        Dim ht As Single = 0.25F
        Dim raw1 As String = ""
        Dim raw3 As String = ""
        Dim layerName As String = "0"
        Dim rot As Single = 0F
        Dim styleName As String = "STANDARD"
        Dim tc As Integer = 256, tcCode As Integer = -1
        Dim lt As String = "BYLAYER"
        Dim lwCode As Integer = -3
        Dim rw As Single = 0F
        Dim lsf As Single = 1.0F
        ' The attachment value defaults to 1, i.e. top-left, when code 71 is absent.
        Dim att As Integer = 1
        Dim extractedFont As String = Nothing

        For i As Integer = s To e - 1
            Dim p = pairs(i)
            Select Case p.Code
                Case 10 : ix = ParseSingle(p.Value)
                Case 20 : iy = ParseSingle(p.Value)
                Case 40 : ht = ParseSingle(p.Value)
                Case 41 : rw = ParseSingle(p.Value)
                Case 44 : lsf = ParseSingle(p.Value)
                Case 50 : rot = ParseSingle(p.Value)
                Case 71 : Integer.TryParse(p.Value, att)
                ' Code 3 pieces are concatenated in file order.
                Case 3 : raw3 &= FixTurkishCharacters(p.Value)
                ' Code 1 holds the final piece; a later code 1 replaces an earlier one.
                Case 1 : raw1 = FixTurkishCharacters(p.Value)
                Case 8 : layerName = FixTurkishCharacters(p.Value)
                Case 7 : styleName = FixTurkishCharacters(p.Value)
                Case 62 : Integer.TryParse(p.Value, tc)
                Case 420 : Integer.TryParse(p.Value, tcCode)
                Case 6 : lt = p.Value
                Case 370 : Integer.TryParse(p.Value, lwCode)
            End Select
        Next

        ' Example: code 3 "ABC", code 3 "DEF", code 1 "GHI" give "ABCDEFGHI".
        Dim ct As String = raw3 & raw1
        If String.IsNullOrEmpty(ct) Then Return Nothing
        ct = CleanTextFormat(ct, extractedFont)
        Dim dxfFont As String = Nothing
        ' The inline font code wins over the style's font, and "Arial" is used when neither
        ' exists.
        If Not String.IsNullOrEmpty(extractedFont) Then
            dxfFont = extractedFont
        ElseIf textStyles IsNot Nothing AndAlso textStyles.ContainsKey(styleName) Then
            dxfFont = textStyles(styleName)
        Else
            dxfFont = "Arial"
        End If
        Dim dotNetFamily As String = MapDxfFontToDotNet(dxfFont)
        rot = NormalizeAngle(rot)
        ' Values outside 1–9 map to top-left; the raw value is also stored on the entity
        ' unchanged.
        Dim al As TextEntity.TextAlignment = MapMTextAttachment(att)
        Dim layer = GetOrCreateLayer(layerName, layerManager)
        Dim ent As New MTextEntity(New PointF(ix, iy), ct)
        ent.Layer = layer.Name
        ent.Color = ResolveEntityColor(tc, tcCode)
        ent.LineType = ConvertDxfLineType(lt)
        ent.LineWeight = GetLineWeightFromDxfCode(lwCode)
        ent.LineWeightIsByLayer = (lwCode = -3 OrElse lwCode = -1)
        ent.TextHeight = If(ht > 0.001F, ht, 0.25F)
        ent.Rotation = rot
        ent.FontFamily = dotNetFamily
        ent.Alignment = al
        ' Spacing factors at or below 0.01 fall back to 1.
        ent.LineSpacingFactor = If(lsf > 0.01F, lsf, 1.0F)
        ent.MTextWidth = rw
        ent.AttachmentPoint = att
        Return ent
    End Function

    ''' <summary>
    ''' Maps MText attachment codes 1–9 row by row: top, middle, bottom, each left, center, right.
    ''' </summary>
    Private Shared Function MapMTextAttachment(ByVal att As Integer) As TextEntity.TextAlignment
        Select Case att
            Case 1 : Return TextEntity.TextAlignment.TopLeft
            Case 2 : Return TextEntity.TextAlignment.TopCenter
            Case 3 : Return TextEntity.TextAlignment.TopRight
            Case 4 : Return TextEntity.TextAlignment.MiddleLeft
            Case 5 : Return TextEntity.TextAlignment.MiddleCenter
            Case 6 : Return TextEntity.TextAlignment.MiddleRight
            Case 7 : Return TextEntity.TextAlignment.BottomLeft
            Case 8 : Return TextEntity.TextAlignment.BottomCenter
            Case 9 : Return TextEntity.TextAlignment.BottomRight
            ' Anything else, including 0 from a failed parse, is top-left.
            Case Else : Return TextEntity.TextAlignment.TopLeft
        End Select
    End Function

    ''' <summary>
    ''' Case-sensitive on purpose: only upper-case \P is a line break here, and lower-case \p codes
    ''' are left for RegexParagraph.
    ''' </summary>
    Private Shared ReadOnly RegexNewLine As New Regex("\\P", RegexOptions.Compiled)
    ''' <summary>
    ''' Group 1 captures the font name up to the first "|" or ";"; the optional group takes the
    ''' "|"-separated options.
    ''' </summary>
    Private Shared ReadOnly RegexFontMatch As New Regex("\\f([^|;]+)(\|[^;]*)?;", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly RegexFontStrip As New Regex("\\f[^;]*;", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Removes height, color, tracking, oblique, width and alignment codes such as "\H2.5x;" or
    ''' "\C1;".
    ''' </summary>
    Private Shared ReadOnly RegexFmtCode As New Regex("\\[HCTQWA]\d+(\.\d+)?[xX]?;", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Removes a whole stacked-text code including its content up to ";".
    ''' </summary>
    Private Shared ReadOnly RegexStack As New Regex("\\S[^;]*;", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' With IgnoreCase this also matches bare \P and \p; it runs after the newline and paragraph
    ''' passes so only leftovers remain.
    ''' </summary>
    Private Shared ReadOnly RegexFormatFlags As New Regex("\\[LlpOo]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly RegexParagraph As New Regex("\\p[^;]*;", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Replaced by a plain space.
    ''' </summary>
    Private Shared ReadOnly RegexTilde As New Regex("\\~", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' A doubled backslash in the pattern matches two literal backslashes, which CleanTextFormat
    ''' collapses to one.
    ''' </summary>
    Private Shared ReadOnly RegexBackslash As New Regex("\\\\", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Strips MText formatting to plain text and reports the first inline font name through
    ''' extractedFont. extractedFont is left untouched when no \f code exists.
    ''' </summary>
    Private Shared Function CleanTextFormat(ByVal raw As String, ByRef extractedFont As String) As String
        If String.IsNullOrEmpty(raw) Then Return raw
        ' Line breaks are converted first, before any code removal.
        Dim r As String = RegexNewLine.Replace(raw, vbLf)
        Dim fm As Match = RegexFontMatch.Match(r)
        ' Only the first \f code is reported. Example: "{\fArial|b1;\H2.5x;Hello\PWorld}" yields
        ' font "Arial" and text "Hello", newline, "World".
        If fm.Success Then
            extractedFont = fm.Groups(1).Value.Trim()
        End If
        r = RegexFontStrip.Replace(r, "")
        r = RegexFmtCode.Replace(r, "")
        r = RegexStack.Replace(r, "")
        ' Paragraph codes with arguments go before the flag pass, so "\pxi-3;" is removed whole
        ' instead of leaving "xi-3;".
        r = RegexParagraph.Replace(r, "")
        r = RegexFormatFlags.Replace(r, "")
        r = RegexTilde.Replace(r, " ")
        ' Escaped backslashes are restored only after the other passes have run.
        r = RegexBackslash.Replace(r, "\")
        r = r.Replace("{", "").Replace("}", "")
        Return r
    End Function

    ''' <summary>
    ''' Maps a block-local entity into the insert's coordinates by scaling, then rotating, then
    ''' translating, and adjusts sizes and angles where the entity type has them.
    ''' </summary>
    Private Shared Sub TransformEntity(ByVal ent As Entity, ByVal insertionPt As PointF, ByVal scaleX As Single, ByVal scaleY As Single, ByVal rotationDeg As Single)
        If ent Is Nothing Then Return

        ' Rotation ile insertion point transformation
        Dim rotationRad As Double = rotationDeg * Math.PI / 180.0
        ' Cosine and sine are computed once and reused for every point the lambda transforms.
        Dim cosR As Single = CSng(Math.Cos(rotationRad))
        Dim sinR As Single = CSng(Math.Sin(rotationRad))

        ' Average scale for radius scaling
        Dim avgScale As Single = (Math.Abs(scaleX) + Math.Abs(scaleY)) / 2.0F

        ' Transform local point to world point
        Dim transformPt As Func(Of PointF, PointF) = Function(pt As PointF) As PointF
                                                          ' Scale
                                                          Dim sx As Single = pt.X * scaleX
                                                          ' Example: local (1,0) with scale 2, rotation 90 and
                                                          ' insertion (10,10) goes (2,0) → about (0,2) → about
                                                          ' (10,12).
                                                          Dim sy As Single = pt.Y * scaleY
                                                          ' Rotate
                                                          Dim rx As Single = sx * cosR - sy * sinR
                                                          Dim ry As Single = sx * sinR + sy * cosR
                                                          ' Translate
                                                          Return New PointF(rx + insertionPt.X, ry + insertionPt.Y)
                                                      End Function

        ' Apply transformation to entity
        If TypeOf ent Is LineEntity Then
            Dim l As LineEntity = DirectCast(ent, LineEntity)
            l.StartPoint = transformPt(l.StartPoint)
            l.EndPoint = transformPt(l.EndPoint)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c As CircleEntity = DirectCast(ent, CircleEntity)
            c.CenterPoint = transformPt(c.CenterPoint)
            ' Radii use the mean of absolute scales, e.g. scale 2 and 4 multiply the radius by 3.
            c.Radius *= avgScale
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a As ArcEntity = DirectCast(ent, ArcEntity)
            a.CenterPoint = transformPt(a.CenterPoint)
            a.Radius *= avgScale
            ' Rotate angles
            ' Non-uniform scale (reflection): negative sx XOR negative sy → angle mirror formulas
            ' Uniform negative scale (sx < 0 AND sy < 0) is a 180° rotation → no mirror needed
            If scaleX < 0 Xor scaleY < 0 Then
                ' With exactly one negative scale the arc is mirrored, and its start and end swap
                ' so it still runs counterclockwise. Example: 0..90 with scaleX −1 becomes
                ' 90..180.
                Dim mirrorBase As Single = If(scaleX < 0, 180.0F, 0.0F)
                Dim newStart As Single = NormalizeAngle(mirrorBase - a.EndAngle + rotationDeg)
                Dim newEnd As Single = NormalizeAngle(mirrorBase - a.StartAngle + rotationDeg)
                a.StartAngle = newStart
                a.EndAngle = newEnd
            Else
                ' With no mirroring, both angles simply rotate with the insert.
                a.StartAngle = NormalizeAngle(a.StartAngle + rotationDeg)
                a.EndAngle = NormalizeAngle(a.EndAngle + rotationDeg)
            End If
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim p As PolylineEntity = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To p.Points.Count - 1
                p.Points(i) = transformPt(p.Points(i))
            Next
        ElseIf TypeOf ent Is MTextEntity Then
            ' MTextEntity is tested before TextEntity, because a TypeOf test also matches derived
            ' types; this branch is what scales the MText width.
            Dim m As MTextEntity = DirectCast(ent, MTextEntity)
            m.Position = transformPt(m.Position)
            ' Text height follows the vertical scale only, and the width follows the horizontal
            ' one.
            m.TextHeight *= Math.Abs(scaleY)
            m.MTextWidth *= Math.Abs(scaleX)
            m.Rotation = NormalizeAngle(m.Rotation + rotationDeg)
        ElseIf TypeOf ent Is TextEntity Then
            Dim t As TextEntity = DirectCast(ent, TextEntity)
            t.Position = transformPt(t.Position)
            t.TextHeight *= Math.Abs(scaleY)
            t.Rotation = NormalizeAngle(t.Rotation + rotationDeg)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim e As EllipseEntity = DirectCast(ent, EllipseEntity)
            e.CenterPoint = transformPt(e.CenterPoint)
            ' The axis end is an absolute point, so it goes through the same point mapping as the
            ' center.
            e.MajorAxisEndPoint = transformPt(e.MajorAxisEndPoint)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim s As SplineEntity = DirectCast(ent, SplineEntity)
            For i As Integer = 0 To s.ControlPoints.Count - 1
                s.ControlPoints(i) = transformPt(s.ControlPoints(i))
            Next
            s.InvalidateCache()
        ElseIf TypeOf ent Is PointEntity Then
            Dim pt As PointEntity = DirectCast(ent, PointEntity)
            pt.Position = transformPt(pt.Position)
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h As HatchEntity = DirectCast(ent, HatchEntity)
            If h.BoundaryLoops IsNot Nothing AndAlso h.BoundaryLoops.Count > 0 Then
                For Each loop2 In h.BoundaryLoops
                    For i As Integer = 0 To loop2.Count - 1
                        loop2(i) = transformPt(loop2(i))
                    Next
                Next
            Else
                For i As Integer = 0 To h.BoundaryPoints.Count - 1
                    h.BoundaryPoints(i) = transformPt(h.BoundaryPoints(i))
                Next
            End If
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rc As RectangleEntity = DirectCast(ent, RectangleEntity)
            ' Transforms two opposite corners and rebuilds an axis-aligned box from them, so a
            ' rotated rectangle becomes the box spanned by those two corners.
            Dim p1 As PointF = transformPt(New PointF(rc.WorldRect.Left, rc.WorldRect.Top))
            Dim p2 As PointF = transformPt(New PointF(rc.WorldRect.Right, rc.WorldRect.Bottom))
            rc.WorldRect = New RectangleF(
                Math.Min(p1.X, p2.X),
                Math.Min(p1.Y, p2.Y),
                Math.Abs(p2.X - p1.X),
                Math.Abs(p2.Y - p1.Y))
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml As MultilineEntity = DirectCast(ent, MultilineEntity)
            For i As Integer = 0 To ml.Points.Count - 1
                ml.Points(i) = transformPt(ml.Points(i))
            Next
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld As LinearDimensionEntity = DirectCast(ent, LinearDimensionEntity)
            ld.StartPoint = transformPt(ld.StartPoint)
            ld.EndPoint = transformPt(ld.EndPoint)
            ' The offset and text height follow the vertical scale only.
            ld.DimensionLineOffset *= Math.Abs(scaleY)
            ld.TextHeight *= Math.Abs(scaleY)
        ElseIf TypeOf ent Is BlockEntity Then
            Dim bl As BlockEntity = DirectCast(ent, BlockEntity)
            ' BlockEntity kendisi transform edilmeli
            bl.InsertionPoint = transformPt(bl.InsertionPoint)
            ' A nested block's own insert values are combined with the outer insert, and its
            ' children are transformed with the outer values as well.
            bl.ScaleX *= scaleX
            bl.ScaleY *= scaleY
            bl.Rotation = NormalizeAngle(bl.Rotation + rotationDeg)
            ' İç entity'leri de transform et (aynı ekleme noktası, ölçek ve dönüşle)
            If bl.Entities IsNot Nothing Then
                For Each childEnt As Entity In bl.Entities
                    ' Children already sit in the nested block's parent coordinates, so they take
                    ' the same outer transform as the nested block.
                    TransformEntity(childEnt, insertionPt, scaleX, scaleY, rotationDeg)
                Next
            End If
        End If
    End Sub

End Class
