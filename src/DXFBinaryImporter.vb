' Reads an AutoCAD binary DXF file and turns it into the program's drawing entities and layers.
' ParseBinaryDxfPairs first flattens the whole file into a list of group-code/value pairs, with
' every value held as a string. Then four passes run over that same list in a fixed order. Text
' styles come first, then layers, then block definitions, then the ENTITIES section. The order
' matters because CreateText needs the style map and CreateInsert needs the block map. The layer
' manager passed in is shared by every pass and gains layers both from the LAYER table and from
' any layer name an entity references.
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Globalization

Public Class DXFBinaryImporter
    ''' <summary>
    ''' One group code and its value, read from the binary stream; numbers and binary chunks are
    ''' stored as invariant-culture or hex text, so every later pass parses strings.
    ''' </summary>
    Private Class DxfPair
        Public Property Code As Integer
        Public Property Value As String
    End Class

    Public Shared Event ProgressChanged(percent As Integer, message As String)

    ''' <summary>
    ''' Entry point. A missing file throws FileNotFoundException before the Try, so it reaches the
    ''' caller unwrapped. Any later failure is rethrown as a general Exception with the original as
    ''' InnerException, including the "no entities" case raised inside the Try.
    ''' </summary>
    Public Shared Function ImportFromDxf(filePath As String, layerManager As LayerManager) As List(Of Entity)
        Dim entities As New List(Of Entity)()

        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("DXF dosyası bulunamadı: " & filePath)
        End If

        Try
            Dim pairs As List(Of DxfPair) = ParseBinaryDxfPairs(filePath)

            ' Styles are extracted before blocks and entities because text inside blocks also
            ' resolves its font through this map.
            Dim textStyles As Dictionary(Of String, String) = ExtractTextStyles(pairs)

            ExtractLayers(pairs, layerManager)

            ' Blocks must be built before the ENTITIES pass: CreateInsert drops any INSERT whose
            ' block name is not already in this dictionary.
            Dim blockDefinitions As Dictionary(Of String, List(Of Entity)) = ExtractBlocks(pairs, layerManager, textStyles)

            entities = ExtractEntities(pairs, layerManager, textStyles, blockDefinitions)

            ' An empty result counts as a failure even when the file parsed without error, for
            ' example a file whose entities are all of unsupported types.
            If entities.Count = 0 Then
                Throw New Exception("DXF dosyasında okunabilir entity bulunamadı")
            End If

        Catch ex As Exception
            Throw New Exception("Binary DXF dosyası okunurken hata oluştu: " & ex.Message, ex)
        End Try

        Return entities
    End Function

    ''' <summary>
    ''' Reads the file sequentially, one pair per iteration: a 16-bit little-endian group code, then
    ''' a value whose binary width is chosen by the code's range. An unrecognised code ends parsing
    ''' without error; only the pairs read so far are returned, and that code is not added. A value
    ''' cut short at end of file makes BinaryReader throw EndOfStreamException, which ImportFromDxf
    ''' wraps.
    ''' </summary>
    Private Shared Function ParseBinaryDxfPairs(filePath As String) As List(Of DxfPair)
        Dim dxfPairs As New List(Of DxfPair)()
        ' Registering the code-pages provider is what makes code page 1254 (Windows Turkish)
        ' available on runtimes that ship only the core encodings; registering again on later
        ' calls is harmless.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim win1254 As Encoding = Encoding.GetEncoding(1254)

        Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New BinaryReader(fileStream)
                If fileStream.Length < 22 Then
                    Throw New Exception("Geçersiz Binary DXF dosyası (Dosya boyutu çok küçük).")
                End If

                ' The 22-byte sentinel is consumed here, so the pair loop starts right after it;
                ' only its leading text is checked, not the trailing bytes.
                Dim header() As Byte = reader.ReadBytes(22)
                Dim headerStr As String = Encoding.ASCII.GetString(header)
                If Not headerStr.StartsWith("AutoCAD Binary DXF") Then
                    Throw New Exception("Dosya geçerli bir AutoCAD Binary DXF formatında değil.")
                End If

                While reader.BaseStream.Position < reader.BaseStream.Length
                    Dim code As Integer = reader.ReadInt16()
                    Dim value As String = ""

                    Select Case code
                        ' String-valued codes are zero-terminated on disk. Bytes are gathered up
                        ' to, but not including, the 0 byte, then decoded as Windows-1254. A
                        ' missing terminator at end of file throws from ReadByte.
                        Case 0 To 9, 100, 102, 105, 300 To 309, 320 To 369, 390 To 399, 410 To 419, 430 To 439, 470 To 481, 999, 1000 To 1003, 1005 To 1009
                            Dim strBytes As New List(Of Byte)
                            Dim b As Byte = reader.ReadByte()
                            While b <> 0
                                strBytes.Add(b)
                                b = reader.ReadByte()
                            End While
                            value = win1254.GetString(strBytes.ToArray())
                            ' Escape sequences are converted at read time, so layer names, style
                            ' names and text all arrive with the Turkish letters already
                            ' substituted.
                            value = FixTurkishCharacters(value)

                        Case 10 To 59, 110 To 149, 210 To 239, 460 To 469, 1010 To 1059
                            ' Doubles are stored with the invariant culture so that ParseSingle,
                            ' which also uses the invariant culture, reads them back the same way
                            ' regardless of the machine's locale.
                            value = reader.ReadDouble().ToString(CultureInfo.InvariantCulture)

                        Case 60 To 79, 170 To 179, 270 To 279, 370 To 389, 400 To 409, 1060 To 1070
                            value = reader.ReadInt16().ToString(CultureInfo.InvariantCulture)

                        Case 90 To 99, 420 To 429, 440 To 459, 1071
                            value = reader.ReadInt32().ToString(CultureInfo.InvariantCulture)

                        ' Codes 280–299 take a single byte on disk.
                        Case 280 To 299
                            value = reader.ReadByte().ToString(CultureInfo.InvariantCulture)

                        Case 160 To 169
                            value = reader.ReadInt64().ToString(CultureInfo.InvariantCulture)

                        ' Binary chunks carry a one-byte length before their bytes.
                        Case 310 To 319, 1004
                            ' The one-byte length limits a chunk to 255 bytes. The bytes become a
                            ' hex string without separators, for example bytes 0A FF giving
                            ' "0AFF".
                            value = BitConverter.ToString(reader.ReadBytes(reader.ReadByte())).Replace("-", "")
                        Case Else
                            ' Exit While leaves the parsing loop, not just the Select, so
                            ' everything after the first unknown code is ignored.
                            Exit While
                    End Select

                    dxfPairs.Add(New DxfPair() With {.Code = code, .Value = value})
                End While
            End Using
        End Using

        Return dxfPairs
    End Function

    ''' <summary>
    ''' Walks the pair list as a small state machine: TABLES section, then LAYER table, then
    ''' individual LAYER records. Each record's pairs are gathered in a code-to-value dictionary and
    ''' turned into a layer when the record ends. A record ends at the next LAYER marker, at ENDTAB
    ''' or at ENDSEC. When a code repeats inside one record, the last value wins.
    ''' </summary>
    Private Shared Sub ExtractLayers(pairs As List(Of DxfPair), layerManager As LayerManager)
        Dim inTablesSection As Boolean = False
        Dim inLayerTable As Boolean = False
        Dim layerData As New Dictionary(Of Integer, String)()
        Dim layerRecordOpen As Boolean = False

        Dim i As Integer = 0
        While i < pairs.Count
            Dim pair As DxfPair = pairs(i)

            ' A SECTION marker is assumed to be followed by its code 2 name; both pairs are
            ' skipped with i += 2. A SECTION that is not followed by a code 2 pair leaves the
            ' current section flags untouched.
            If pair.Code = 0 AndAlso pair.Value = "SECTION" Then
                If i + 1 < pairs.Count AndAlso pairs(i + 1).Code = 2 Then
                    inTablesSection = (pairs(i + 1).Value = "TABLES")
                    inLayerTable = False
                End If
                i += 2
                Continue While
            End If

            If pair.Code = 0 AndAlso pair.Value = "ENDSEC" Then
                ' Flushes a record still open when a section ends without ENDTAB, so the last
                ' layer is not lost.
                If inLayerTable AndAlso layerData.Count > 0 Then
                    CreateLayerFromData(layerData, layerManager)
                    layerData.Clear()
                End If
                inTablesSection = False
                inLayerTable = False
                i += 1
                Continue While
            End If

            If inTablesSection AndAlso pair.Code = 0 AndAlso pair.Value = "TABLE" Then
                If i + 1 < pairs.Count AndAlso pairs(i + 1).Code = 2 Then
                    inLayerTable = (pairs(i + 1).Value = "LAYER")
                    ' Clearing layerRecordOpen here keeps the table header's own pairs, such as
                    ' its handle and entry count, out of the first layer's data.
                    layerRecordOpen = False
                End If
                i += 2
                Continue While
            End If

            ' Inside the layer table, a code 0 "LAYER" opens a new record and ENDTAB closes the
            ' table. Both first flush the record collected so far.
            If inLayerTable AndAlso pair.Code = 0 AndAlso (pair.Value = "ENDTAB" OrElse pair.Value = "LAYER") Then
                If layerData.Count > 0 Then
                    CreateLayerFromData(layerData, layerManager)
                    layerData.Clear()
                End If

                If pair.Value = "ENDTAB" Then
                    inLayerTable = False
                End If
                layerRecordOpen = (pair.Value = "LAYER")
                i += 1
                Continue While
            End If

            ' Code 0 pairs are never stored, so only attribute pairs such as 2 (name), 62
            ' (colour), 6 (linetype) and 370 (lineweight) reach CreateLayerFromData.
            If inLayerTable AndAlso layerRecordOpen AndAlso pair.Code <> 0 Then
                layerData(pair.Code) = pair.Value
            End If

            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Builds a case-insensitive map from text style name (code 2) to font name (code 3) out of the
    ''' STYLE table. It uses the same section/table/record walk as ExtractLayers. A style is
    ''' recorded only when both codes were seen. A later style with the same name overwrites the
    ''' earlier one.
    ''' </summary>
    Private Shared Function ExtractTextStyles(pairs As List(Of DxfPair)) As Dictionary(Of String, String)
        Dim fontMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim inTables As Boolean = False
        Dim inStyleTable As Boolean = False
        Dim currentStyleName As String = Nothing
        Dim currentFont As String = Nothing

        Dim idx As Integer = 0
        While idx < pairs.Count
            Dim p As DxfPair = pairs(idx)

            If p.Code = 0 AndAlso p.Value = "SECTION" Then
                If idx + 1 < pairs.Count AndAlso pairs(idx + 1).Code = 2 Then
                    inTables = (pairs(idx + 1).Value = "TABLES")
                    inStyleTable = False
                End If
                idx += 2
                Continue While
            End If

            If p.Code = 0 AndAlso p.Value = "ENDSEC" Then
                ' Same end-of-section flush as in ExtractLayers, for a style table that is not
                ' closed by ENDTAB.
                If inStyleTable AndAlso currentStyleName IsNot Nothing AndAlso currentFont IsNot Nothing Then
                    fontMap(currentStyleName) = currentFont
                End If
                inTables = False
                inStyleTable = False
                currentStyleName = Nothing
                currentFont = Nothing
                idx += 1
                Continue While
            End If

            If inTables AndAlso p.Code = 0 AndAlso p.Value = "TABLE" Then
                If idx + 1 < pairs.Count AndAlso pairs(idx + 1).Code = 2 Then
                    inStyleTable = (pairs(idx + 1).Value = "STYLE")
                End If
                idx += 2
                Continue While
            End If

            If inStyleTable AndAlso p.Code = 0 AndAlso (p.Value = "ENDTAB" OrElse p.Value = "STYLE") Then
                If currentStyleName IsNot Nothing AndAlso currentFont IsNot Nothing Then
                    fontMap(currentStyleName) = currentFont
                End If
                If p.Value = "ENDTAB" Then inStyleTable = False
                currentStyleName = Nothing
                currentFont = Nothing
                idx += 1
                Continue While
            End If

            ' Header pairs of the STYLE table are also read here, so a code 2 before the first
            ' STYLE record sets currentStyleName. It is cleared when that first record begins.
            If inStyleTable Then
                If p.Code = 2 Then currentStyleName = p.Value
                If p.Code = 3 Then currentFont = p.Value
            End If

            idx += 1
        End While

        Return fontMap
    End Function

    ''' <summary>
    ''' Collects the entities between each BLOCK and ENDBLK in the BLOCKS section into a named list,
    ''' using the same range slicing and CreateEntity dispatch as ExtractEntities. The dictionary
    ''' under construction is passed to CreateEntity. As a result, an INSERT nested in a block
    ''' resolves only when its target block appeared earlier in the file.
    ''' </summary>
    Private Shared Function ExtractBlocks(pairs As List(Of DxfPair), layerManager As LayerManager, textStyles As Dictionary(Of String, String)) As Dictionary(Of String, List(Of Entity))
        Dim blockDefs As New Dictionary(Of String, List(Of Entity))(StringComparer.OrdinalIgnoreCase)

        Dim inBlocksSection As Boolean = False
        Dim currentBlockName As String = Nothing
        Dim currentBlockEntities As New List(Of Entity)()

        Dim i As Integer = 0
        While i < pairs.Count
            Dim pair As DxfPair = pairs(i)

            If pair.Code = 0 AndAlso pair.Value = "SECTION" Then
                If i + 1 < pairs.Count AndAlso pairs(i + 1).Code = 2 Then
                    inBlocksSection = (pairs(i + 1).Value = "BLOCKS")
                End If
                i += 2
                Continue While
            End If

            If pair.Code = 0 AndAlso pair.Value = "ENDSEC" Then
                inBlocksSection = False
                i += 1
                Continue While
            End If

            ' The block name is searched forward only up to the next code 0. A BLOCK without a
            ' code 2 leaves currentBlockName Nothing, so its entities are skipped and nothing is
            ' stored at ENDBLK.
            If inBlocksSection AndAlso pair.Code = 0 AndAlso pair.Value = "BLOCK" Then
                currentBlockEntities.Clear()
                currentBlockName = Nothing

                For nameIdx As Integer = i + 1 To pairs.Count - 1
                    If pairs(nameIdx).Code = 0 Then Exit For
                    If pairs(nameIdx).Code = 2 Then
                        currentBlockName = pairs(nameIdx).Value
                        Exit For
                    End If
                Next

                ' Advancing by one lets the BLOCK header's own pairs fall through to the plain i
                ' += 1 below; they are not treated as entities because none of them has code 0.
                i += 1
                Continue While
            End If

            If inBlocksSection AndAlso pair.Code = 0 AndAlso pair.Value = "ENDBLK" Then
                ' With duplicate block names the first definition is kept. The list is copied
                ' because currentBlockEntities is cleared and reused for the next block.
                If currentBlockName IsNot Nothing AndAlso Not blockDefs.ContainsKey(currentBlockName) Then
                    blockDefs(currentBlockName) = New List(Of Entity)(currentBlockEntities)
                End If
                currentBlockName = Nothing
                i += 1
                Continue While
            End If

            ' Any other code 0 inside an open block starts an entity; its pairs run from the next
            ' index up to endIdx, and parsing resumes at endIdx.
            If inBlocksSection AndAlso pair.Code = 0 AndAlso currentBlockName IsNot Nothing Then
                Dim entityType As String = pair.Value
                Dim startIdx As Integer = i + 1
                Dim endIdx As Integer = startIdx

                ' A POLYLINE's range runs up to the SEQEND marker so that its VERTEX subentities
                ' are included. The inner loop stops at once because SEQEND itself has code 0. As
                ' a result endIdx points at SEQEND, which the main loop then visits as an entity
                ' type that CreateEntity ignores. If no SEQEND follows, the range runs to the end
                ' of the list.
                If entityType.ToUpper() = "POLYLINE" Then
                    While endIdx < pairs.Count
                        If pairs(endIdx).Code = 0 AndAlso pairs(endIdx).Value.ToUpper() = "SEQEND" Then
                            While endIdx < pairs.Count AndAlso pairs(endIdx).Code <> 0
                                endIdx += 1
                            End While
                            Exit While
                        End If
                        endIdx += 1
                    End While
                Else
                    ' Any other entity ends at the next code 0 pair. For example, a LINE marker at
                    ' index 100 with attribute pairs at 101 to 108 and a code 0 at 109 gives
                    ' startIdx 101 and endIdx 109, and the loop continues at 109.
                    While endIdx < pairs.Count
                        If pairs(endIdx).Code = 0 Then Exit While
                        endIdx += 1
                    End While
                End If

                Dim parsedEntity As Entity = CreateEntity(entityType, pairs, startIdx, endIdx, layerManager, textStyles, blockDefs)
                If parsedEntity IsNot Nothing Then
                    currentBlockEntities.Add(parsedEntity)
                End If

                i = endIdx
                Continue While
            End If

            i += 1
        End While

        Return blockDefs
    End Function

    ''' <summary>
    ''' Collects the top-level drawing entities from the ENTITIES section. Each code 0 pair inside
    ''' the section is taken as an entity type. Its attribute range is cut out exactly as in
    ''' ExtractBlocks, and the entity is added only when CreateEntity returns something.
    ''' </summary>
    Private Shared Function ExtractEntities(pairs As List(Of DxfPair), layerManager As LayerManager, textStyles As Dictionary(Of String, String), blockDefs As Dictionary(Of String, List(Of Entity))) As List(Of Entity)
        Dim result As New List(Of Entity)()

        Dim inEntitiesSection As Boolean = False
        Dim i As Integer = 0

        While i < pairs.Count
            Dim pair As DxfPair = pairs(i)

            If pair.Code = 0 AndAlso pair.Value = "SECTION" Then
                If i + 1 < pairs.Count AndAlso pairs(i + 1).Code = 2 Then
                    inEntitiesSection = (pairs(i + 1).Value = "ENTITIES")
                End If
                i += 2
                Continue While
            End If

            If pair.Code = 0 AndAlso pair.Value = "ENDSEC" Then
                inEntitiesSection = False
                i += 1
                Continue While
            End If

            ' Every code 0 in the section, including SEQEND and unsupported types, is sent through
            ' CreateEntity; those simply return Nothing and are skipped.
            If inEntitiesSection AndAlso pair.Code = 0 Then
                Dim entityType As String = pair.Value
                Dim startIdx As Integer = i + 1
                Dim endIdx As Integer = startIdx

                If entityType.ToUpper() = "POLYLINE" Then
                    While endIdx < pairs.Count
                        If pairs(endIdx).Code = 0 AndAlso pairs(endIdx).Value.ToUpper() = "SEQEND" Then
                            While endIdx < pairs.Count AndAlso pairs(endIdx).Code <> 0
                                endIdx += 1
                            End While
                            Exit While
                        End If
                        endIdx += 1
                    End While
                Else
                    While endIdx < pairs.Count
                        If pairs(endIdx).Code = 0 Then Exit While
                        endIdx += 1
                    End While
                End If

                Dim parsedEntity As Entity = CreateEntity(entityType, pairs, startIdx, endIdx, layerManager, textStyles, blockDefs)
                If parsedEntity IsNot Nothing Then
                    result.Add(parsedEntity)
                End If

                i = endIdx
                Continue While
            End If

            i += 1
        End While

        Return result
    End Function

    ''' <summary>
    ''' Dispatches on the entity type name, compared in upper case, to a builder that reads the
    ''' half-open pair range [startIdx, endIdx). Unsupported types return Nothing. Any exception
    ''' inside a builder also yields Nothing, so one malformed entity, such as a non-numeric flag,
    ''' is dropped instead of aborting the import.
    ''' </summary>
    Private Shared Function CreateEntity(entityType As String, pairs As List(Of DxfPair), startIdx As Integer, endIdx As Integer, layerManager As LayerManager, textStyles As Dictionary(Of String, String), blockDefs As Dictionary(Of String, List(Of Entity))) As Entity
        Try
            Select Case entityType.ToUpper()
                Case "LINE"
                    Return CreateLine(pairs, startIdx, endIdx, layerManager)
                Case "LWPOLYLINE"
                    Return CreateLwPolyline(pairs, startIdx, endIdx, layerManager)
                Case "POLYLINE"
                    Return CreatePolyline(pairs, startIdx, endIdx, layerManager)
                Case "ARC"
                    Return CreateArc(pairs, startIdx, endIdx, layerManager)
                Case "CIRCLE"
                    Return CreateCircle(pairs, startIdx, endIdx, layerManager)
                Case "TEXT"
                    Return CreateText(pairs, startIdx, endIdx, layerManager, textStyles)
                Case "MTEXT"
                    ' Codes 11/21 of MTEXT hold a direction vector, not an alignment point.
                    Dim mtextPairs As New List(Of DxfPair)()
                    ' The filtered list is rebuilt from index 0, so CreateText is called with the
                    ' range 0 to Count instead of the original indices. Without codes 11/21,
                    ' hasSecondPoint stays False and the text is placed at code 10/20 with
                    ' BottomLeft alignment.
                    For k As Integer = startIdx To endIdx - 1
                        If pairs(k).Code <> 11 AndAlso pairs(k).Code <> 21 Then mtextPairs.Add(pairs(k))
                    Next
                    Return CreateText(mtextPairs, 0, mtextPairs.Count, layerManager, textStyles)
                Case "ELLIPSE"
                    Return CreateEllipse(pairs, startIdx, endIdx, layerManager)
                Case "SPLINE"
                    Return CreateSpline(pairs, startIdx, endIdx, layerManager)
                Case "INSERT"
                    Return CreateInsert(pairs, startIdx, endIdx, layerManager, blockDefs)
                Case Else
                    Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
    End Function

#Region "Entity oluşturma fonksiyonları"

    ''' <summary>
    ''' Reads start point 10/20 and end point 11/21. Z coordinates are ignored. Any coordinate that
    ''' is missing stays 0, and the layer defaults to "0".
    ''' </summary>
    Private Shared Function CreateLine(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As LineEntity
        Dim x1 As Single = 0, y1 As Single = 0, x2 As Single = 0, y2 As Single = 0
        Dim layerName As String = "0"

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 10 : x1 = ParseSingle(p.Value)
                Case 20 : y1 = ParseSingle(p.Value)
                Case 11 : x2 = ParseSingle(p.Value)
                Case 21 : y2 = ParseSingle(p.Value)
                Case 8 : layerName = p.Value
                Case 9 : Continue For
            End Select
        Next

        ' The layer is looked up or created so that the entity's lineweight can be copied from it;
        ' colour and linetype are left as "ByLayer".
        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New LineEntity(New PointF(x1, y1), New PointF(x2, y2)) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Builds vertices from consecutive 10/20 pairs. A 20 only completes a vertex when a 10 is
    ''' pending. A 10 followed by another 10 keeps only the later X. Bulges and widths are not read.
    ''' </summary>
    Private Shared Function CreateLwPolyline(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As PolylineEntity
        Dim vertices As New List(Of PointF)
        Dim pendingX As Single? = Nothing
        Dim layerName As String = "0"
        Dim isClosed As Boolean = False

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)

            Select Case p.Code
                Case 10
                    pendingX = ParseSingle(p.Value)
                Case 20
                    If pendingX.HasValue Then
                        vertices.Add(New PointF(pendingX.Value, ParseSingle(p.Value)))
                        pendingX = Nothing
                    End If
                Case 70
                    ' Integer.Parse throws on a malformed flag; CreateEntity catches it and the
                    ' polyline is dropped.
                    Dim flags As Integer = Integer.Parse(p.Value, CultureInfo.InvariantCulture)
                    If (flags And 1) = 1 Then isClosed = True
                Case 8
                    layerName = p.Value
            End Select

        Next

        ' Fewer than two vertices cannot form a segment, so no entity is produced.
        If vertices.Count < 2 Then Return Nothing
        ' A closed polyline is represented by repeating the first vertex at the end and passing
        ' False as the closed flag. For example, a closed square of 4 points becomes 5 points.
        ' Two-point closed polylines are left unchanged.
        If isClosed AndAlso vertices.Count >= 3 Then
            vertices.Add(vertices(0))
        End If

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New PolylineEntity(vertices, False) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Reads a heavy POLYLINE whose range includes its VERTEX subentities. Layer and closed flag
    ''' are taken only from the header, before the first VERTEX, so a vertex's own code 8 or 70 does
    ''' not override them. Each vertex's 10/20 is held until the next code 0 commits it.
    ''' </summary>
    Private Shared Function CreatePolyline(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As PolylineEntity
        Dim points As New List(Of PointF)
        Dim layerName As String = "0"
        Dim inVertex As Boolean = False
        Dim currentX As Single? = Nothing
        Dim currentY As Single? = Nothing
        Dim isClosed As Boolean = False

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)

            If p.Code = 8 AndAlso Not inVertex Then
                layerName = p.Value
            ElseIf p.Code = 70 AndAlso Not inVertex Then
                If (Integer.Parse(p.Value, CultureInfo.InvariantCulture) And 1) = 1 Then isClosed = True
            ElseIf p.Code = 0 AndAlso p.Value.ToUpper() = "VERTEX" Then
                inVertex = True
                If currentX.HasValue AndAlso currentY.HasValue Then
                    points.Add(New PointF(currentX.Value, currentY.Value))
                End If
                currentX = Nothing
                currentY = Nothing
            ElseIf inVertex Then
                If p.Code = 10 Then
                    currentX = ParseSingle(p.Value)
                ElseIf p.Code = 20 Then
                    currentY = ParseSingle(p.Value)
                ElseIf p.Code = 0 Then
                    If currentX.HasValue AndAlso currentY.HasValue Then
                        points.Add(New PointF(currentX.Value, currentY.Value))
                    End If
                    inVertex = False
                    currentX = Nothing
                    currentY = Nothing
                End If
            End If
        Next

        ' The range ends before SEQEND, so the last vertex is still pending here and has to be
        ' committed after the loop.
        If inVertex AndAlso currentX.HasValue AndAlso currentY.HasValue Then
            points.Add(New PointF(currentX.Value, currentY.Value))
        End If

        If points.Count < 2 Then Return Nothing
        ' Closing works as in CreateLwPolyline: the first point is appended and the entity is
        ' passed as open.
        If isClosed AndAlso points.Count >= 3 Then
            points.Add(points(0))
        End If
        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New PolylineEntity(points, False) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Reads centre, radius and the start/end angles in degrees. Defaults are radius 10 and 0 to 90
    ''' degrees when codes are missing.
    ''' </summary>
    Private Shared Function CreateArc(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As ArcEntity
        Dim x As Single = 0, y As Single = 0, r As Single = 10
        Dim startAngle As Single = 0, endAngle As Single = 90
        Dim layerName As String = "0"

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 10 : x = ParseSingle(p.Value)
                Case 20 : y = ParseSingle(p.Value)
                Case 40 : r = ParseSingle(p.Value)
                Case 50 : startAngle = ParseSingle(p.Value)
                Case 51 : endAngle = ParseSingle(p.Value)
                Case 8 : layerName = p.Value
            End Select
        Next

        ' The angles are mirrored and swapped: the new start is 360 minus the old end, and the new
        ' end is 360 minus the old start. For example, 30 to 120 becomes 240 to 330, which keeps
        ' the same sweep length with the direction reversed.
        Dim startDeg As Single = NormalizeAngle(360.0F - endAngle)
        Dim endDeg As Single = NormalizeAngle(360.0F - startAngle)

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New ArcEntity(New PointF(x, y), r, startDeg, endDeg) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Reads centre 10/20 and radius 40. The radius defaults to 10 when code 40 is absent.
    ''' </summary>
    Private Shared Function CreateCircle(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As CircleEntity
        Dim x As Single = 0, y As Single = 0, r As Single = 10
        Dim layerName As String = "0"

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 10 : x = ParseSingle(p.Value)
                Case 20 : y = ParseSingle(p.Value)
                Case 40 : r = ParseSingle(p.Value)
                Case 8 : layerName = p.Value
            End Select
        Next

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New CircleEntity(New PointF(x, y), r) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Shared by TEXT and filtered MTEXT. It gathers position, optional alignment point, height,
    ''' rotation, style, justification and content. It then resolves the font through the style map,
    ''' turns paragraph codes into line breaks and strips braces. Finally it picks the alignment and
    ''' the anchor point.
    ''' </summary>
    Private Shared Function CreateText(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager, textStyles As Dictionary(Of String, String)) As TextEntity
        Dim x As Single = 0, y As Single = 0
        Dim x2 As Single = 0, y2 As Single = 0
        Dim height As Single = 2.0F
        Dim content As String = "Text", layerName As String = "0"
        Dim rotation As Single = 0.0F
        Dim hasSecondPoint As Boolean = False
        Dim hJust As Integer = 0, vJust As Integer = 0
        Dim styleName As String = "STANDARD"
        Dim fontName As String = "Arial"
        Dim leadingText As String = ""

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 10 : x = ParseSingle(p.Value)
                Case 20 : y = ParseSingle(p.Value)
                Case 11 : x2 = ParseSingle(p.Value) : hasSecondPoint = True
                Case 21 : y2 = ParseSingle(p.Value) : hasSecondPoint = True
                Case 40 : height = ParseSingle(p.Value)
                ' Content is assembled when code 1 is seen. Any code 3 chunks that appear after
                ' the code 1 pair are therefore not included.
                Case 1 : content = FixTurkishCharacters(leadingText & p.Value)
                Case 8 : layerName = p.Value
                Case 7 : styleName = p.Value
                ' Code 3 chunks are collected in order and placed before the code 1 text.
                Case 3 : leadingText &= p.Value
                Case 50 : rotation = ParseSingle(p.Value)
                ' TryParse leaves 0 (left or baseline) when a justification value is not numeric.
                Case 72 : Integer.TryParse(p.Value, hJust)
                Case 73 : Integer.TryParse(p.Value, vJust)
            End Select
        Next

        ' The style's font name from the STYLE table is used when known. Otherwise the style name
        ' itself, or "STANDARD" if no code 7 was present, becomes the font family.
        If textStyles IsNot Nothing AndAlso textStyles.ContainsKey(styleName) Then
            fontName = textStyles(styleName)
        Else
            fontName = styleName
        End If

        rotation = NormalizeAngle(rotation)

        If content IsNot Nothing Then
            ' Only \P and \p codes and braces are handled; other MTEXT formatting codes remain in
            ' the text as written.
            content = content.Replace("\P", Environment.NewLine).Replace("\p", Environment.NewLine).Replace("{", "").Replace("}", "")
        End If

        Dim alignment As TextEntity.TextAlignment = MapDxfAlignment(hJust, vJust, hasSecondPoint)
        ' When either 11 or 21 was present, both coordinates of the anchor come from the second
        ' point. A missing half stays 0.
        Dim finalX As Single = If(hasSecondPoint, x2, x)
        Dim finalY As Single = If(hasSecondPoint, y2, y)

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New TextEntity(New PointF(finalX, finalY), content) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight,
            .TextHeight = height,
            .Rotation = rotation,
            .FontFamily = fontName,
            .Alignment = alignment
        }
    End Function

    ''' <summary>
    ''' Reads centre 10/20, major-axis vector 11/21, which in DXF is relative to the centre, and the
    ''' minor-to-major ratio 40. Start and end parameters are not read, so every ellipse is built as
    ''' a full 0 to 360 curve.
    ''' </summary>
    Private Shared Function CreateEllipse(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As EllipseEntity
        Dim x As Single = 0, y As Single = 0
        Dim majorX As Single = 10.0F, majorY As Single = 0.0F
        Dim ratio As Single = 0.5F
        Dim layerName As String = "0"

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 10 : x = ParseSingle(p.Value)
                Case 20 : y = ParseSingle(p.Value)
                Case 11 : majorX = ParseSingle(p.Value)
                Case 21 : majorY = ParseSingle(p.Value)
                Case 40 : ratio = ParseSingle(p.Value)
                Case 8 : layerName = p.Value
            End Select
        Next

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Return New EllipseEntity(New PointF(x, y), New PointF(majorX, majorY), ratio, 0, 360) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }
    End Function

    ''' <summary>
    ''' Reads degree (71), closed flag (bit 1 of 70), knot values (40, in file order) and control
    ''' points from 10/20 pairs. Weights and fit points are not read. Fewer than two control points
    ''' yields Nothing.
    ''' </summary>
    Private Shared Function CreateSpline(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager) As SplineEntity
        Dim points As New List(Of PointF)
        Dim knots As New List(Of Single)
        Dim pendingX As Single? = Nothing
        Dim layerName As String = "0"
        Dim degree As Integer = 3
        Dim isClosed As Boolean = False

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 8 : layerName = p.Value
                Case 70
                    Dim flag As Integer = Integer.Parse(p.Value, CultureInfo.InvariantCulture)
                    If (flag And 1) = 1 Then isClosed = True
                Case 71 : degree = Integer.Parse(p.Value, CultureInfo.InvariantCulture)
                Case 40 : knots.Add(ParseSingle(p.Value))
                Case 10 : pendingX = ParseSingle(p.Value)
                Case 20
                    If pendingX.HasValue Then
                        points.Add(New PointF(pendingX.Value, ParseSingle(p.Value)))
                        pendingX = Nothing
                    End If
            End Select
        Next

        If points.Count < 2 Then Return Nothing

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Dim sp As New SplineEntity(points, degree) With {
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight,
            .IsClosed = isClosed,
            .Knots = knots
        }
        ' The cache is invalidated after the initializer has assigned Knots and IsClosed, which
        ' were not available when the constructor ran.
        sp.InvalidateCache()
        Return sp
    End Function

    ''' <summary>
    ''' Reads the block name, insertion point, X/Y scale (default 1) and rotation. It then fills a
    ''' BlockEntity with clones of the named block's entities. Clones keep each insertion
    ''' independent of the definition and of other insertions of the same block.
    ''' </summary>
    Private Shared Function CreateInsert(pairs As List(Of DxfPair), s As Integer, e As Integer, layerManager As LayerManager, blockDefs As Dictionary(Of String, List(Of Entity))) As BlockEntity
        Dim blockName As String = ""
        Dim insertX As Single = 0.0F, insertY As Single = 0.0F
        Dim scaleX As Single = 1.0F, scaleY As Single = 1.0F
        Dim rotation As Single = 0.0F
        Dim layerName As String = "0"

        For i As Integer = s To e - 1
            Dim p As DxfPair = pairs(i)
            Select Case p.Code
                Case 2 : blockName = p.Value
                Case 10 : insertX = ParseSingle(p.Value)
                Case 20 : insertY = ParseSingle(p.Value)
                Case 41 : scaleX = ParseSingle(p.Value)
                Case 42 : scaleY = ParseSingle(p.Value)
                Case 50 : rotation = ParseSingle(p.Value)
                Case 8 : layerName = p.Value
            End Select
        Next

        ' A missing name, or a block not yet collected, including a block defined later in the
        ' BLOCKS section, makes the insertion disappear from the result.
        If String.IsNullOrEmpty(blockName) OrElse Not blockDefs.ContainsKey(blockName) Then Return Nothing

        Dim targetLayer As Layer = GetOrCreateLayer(layerName, layerManager)
        Dim insertBlock As New BlockEntity() With {
            .BlockName = blockName,
            .InsertionPoint = New PointF(insertX, insertY),
            .ScaleX = scaleX,
            .ScaleY = scaleY,
            .Rotation = rotation,
            .Layer = targetLayer.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer",
            .LineWeight = targetLayer.LineWeight
        }

        For Each ent As Entity In blockDefs(blockName)
            insertBlock.Entities.Add(ent.Clone())
        Next

        Return insertBlock
    End Function

#End Region

    ''' <summary>
    ''' Maps DXF horizontal (72) and vertical (73) justification to a nine-way alignment. Horizontal
    ''' values 0, 3 and 5 count as left, and any value other than 1 or 2 also ends in a Left case.
    ''' Examples: hJust 1 with vJust 2 gives MiddleCenter; hJust 4 with vJust 3 gives TopLeft; any
    ''' call without an alignment point gives BottomLeft.
    ''' </summary>
    Private Shared Function MapDxfAlignment(hJust As Integer, vJust As Integer, hasAlignPt As Boolean) As TextEntity.TextAlignment
        If Not hasAlignPt Then Return TextEntity.TextAlignment.BottomLeft

        Dim h As Integer = If(hJust = 0 OrElse hJust = 3 OrElse hJust = 5, 0, hJust)

        Select Case vJust
            Case 3
                Select Case h
                    Case 1 : Return TextEntity.TextAlignment.TopCenter
                    Case 2 : Return TextEntity.TextAlignment.TopRight
                    Case Else : Return TextEntity.TextAlignment.TopLeft
                End Select
            Case 2
                Select Case h
                    Case 1 : Return TextEntity.TextAlignment.MiddleCenter
                    Case 2 : Return TextEntity.TextAlignment.MiddleRight
                    Case Else : Return TextEntity.TextAlignment.MiddleLeft
                End Select
            Case 1, 0
                Select Case h
                    Case 1 : Return TextEntity.TextAlignment.BottomCenter
                    Case 2 : Return TextEntity.TextAlignment.BottomRight
                    Case Else : Return TextEntity.TextAlignment.BottomLeft
                End Select
            Case Else
                Return TextEntity.TextAlignment.BottomLeft
        End Select
    End Function

#Region "Layer ve özellik dönüşümleri"

    ''' <summary>
    ''' Turns one layer record into a Layer when no layer of that name exists yet, so existing
    ''' layers keep their settings. The defaults are colour 7, CONTINUOUS linetype and lineweight
    ''' -3. Any exception is swallowed, so a bad record only loses that layer.
    ''' </summary>
    Private Shared Sub CreateLayerFromData(data As Dictionary(Of Integer, String), layerManager As LayerManager)
        Try
            ' A nameless record gets "Layer_" plus the first 8 characters of a new GUID, so each
            ' such record creates a distinct layer.
            Dim layerName As String = If(data.ContainsKey(2), data(2), "Layer_" & Guid.NewGuid().ToString().Substring(0, 8))
            Dim fixedName As String = FixTurkishCharacters(layerName)
            Dim colorCode As String = If(data.ContainsKey(62), data(62), "7")
            Dim linetype As String = If(data.ContainsKey(6), data(6), "CONTINUOUS")
            Dim lineweight As String = If(data.ContainsKey(370), data(370), "-3")

            Dim layerColor As Color = GetColorFromDxfCode(colorCode)
            Dim lineW As Single = GetLineWeightFromDxfCode(lineweight)
            Dim styleName As String = ConvertDxfLineType(linetype)

            If layerManager.GetLayerByName(fixedName) Is Nothing Then
                Dim newLayer As New Layer(fixedName, layerColor, lineW, styleName)
                layerManager.AddLayer(newLayer)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the layer named by an entity, creating a black, 0.25-weight, Solid layer when the
    ''' LAYER table did not define it. The name goes through FixTurkishCharacters just as in
    ''' CreateLayerFromData, so both paths look up the same key.
    ''' </summary>
    Private Shared Function GetOrCreateLayer(layerName As String, layerManager As LayerManager) As Layer
        Dim fixedName As String = FixTurkishCharacters(layerName)
        Dim foundLayer As Layer = layerManager.GetLayerByName(fixedName)
        If foundLayer IsNot Nothing Then Return foundLayer

        foundLayer = New Layer(fixedName, Color.Black, 0.25F, "Solid")
        layerManager.AddLayer(foundLayer)
        Return foundLayer
    End Function

    ''' <summary>
    ''' Translates an ACI colour number: 1 to 9 map to fixed colours (7 is white), and 10 to 249 go
    ''' to GetColorFromIndex. Zero, 250 and above, negative numbers and non-numeric text all give
    ''' black.
    ''' </summary>
    Private Shared Function GetColorFromDxfCode(colorCode As String) As Color
        Dim idx As Integer
        If Integer.TryParse(colorCode, idx) Then
            Select Case idx
                Case 1 : Return Color.Red
                Case 2 : Return Color.Yellow
                Case 3 : Return Color.Green
                Case 4 : Return Color.Cyan
                Case 5 : Return Color.Blue
                Case 6 : Return Color.Magenta
                Case 7 : Return Color.White
                Case 8 : Return Color.Gray
                Case 9 : Return Color.LightGray
                Case 10 To 249 : Return GetColorFromIndex(idx)
                Case Else : Return Color.Black
            End Select
        End If
        Return Color.Black
    End Function

    ''' <summary>
    ''' Converts a DXF lineweight in hundredths of a millimetre to millimetres, for example 35 to
    ''' 0.35. The value -3 gives 0. Any other value not listed, including -1 and -2 or a non-numeric
    ''' string, gives 0.25.
    ''' </summary>
    Private Shared Function GetLineWeightFromDxfCode(lineWeightCode As String) As Single
        Dim value As Integer
        If Integer.TryParse(lineWeightCode, value) Then
            Select Case value
                Case -3 : Return 0.0F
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
                Case Else : Return 0.25F
            End Select
        End If
        Return 0.25F
    End Function

    ''' <summary>
    ''' Case-insensitive mapping of DXF linetype names to the program's four style names; any
    ''' unknown linetype is drawn as Solid.
    ''' </summary>
    Private Shared Function ConvertDxfLineType(dxfLineType As String) As String
        Select Case dxfLineType.ToUpper()
            Case "CONTINUOUS", "BYLAYER", "BYBLOCK" : Return "Solid"
            Case "DASHED", "HIDDEN" : Return "Dash"
            Case "DOTTED", "DOT" : Return "Dot"
            Case "DASHDOT" : Return "DashDot"
            Case Else : Return "Solid"
        End Select
    End Function

    ''' <summary>
    ''' Indexes below 16 come from a fixed list. Others get RGB channels from index times 37, 67 and
    ''' 97, each taken modulo 255 (Mod binds looser than *). For example, index 20 gives (230, 65,
    ''' 155).
    ''' </summary>
    Private Shared Function GetColorFromIndex(index As Integer) As Color
        Dim knownColors As Color() = {
            Color.Black, Color.Red, Color.Yellow, Color.Green, Color.Cyan, Color.Blue, Color.Magenta,
            Color.White, Color.Gray, Color.LightGray, Color.DarkRed, Color.DarkGreen, Color.DarkBlue,
            Color.DarkCyan, Color.DarkMagenta, Color.DarkGray
        }
        If index >= 0 AndAlso index < knownColors.Length Then Return knownColors(index)
        Return Color.FromArgb(index * 37 Mod 255, index * 67 Mod 255, index * 97 Mod 255)
    End Function

#End Region

    ''' <summary>
    ''' Parses with the invariant culture to match how ParseBinaryDxfPairs formatted the doubles.
    ''' Unparseable text becomes 0 instead of throwing, and doubles are narrowed to single
    ''' precision.
    ''' </summary>
    Private Shared Function ParseSingle(v As String) As Single
        Dim s As Single
        If Single.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, s) Then Return s
        Return 0.0F
    End Function

    ''' <summary>
    ''' Brings an angle into [0, 360): Mod keeps the sign, so -30 becomes 330 and 725 becomes 5.
    ''' </summary>
    Private Shared Function NormalizeAngle(angle As Single) As Single
        angle = angle Mod 360
        If angle < 0 Then angle += 360
        Return angle
    End Function

    ''' <summary>
    ''' Replaces \U+ escape sequences and two-letter %% codes with Turkish letters. Replacement is
    ''' case-sensitive per code, and each call does only one pass per sequence. Null or empty input
    ''' is returned unchanged.
    ''' </summary>
    Private Shared Function FixTurkishCharacters(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then Return input

        ' Only the upper-case "\U+" prefix with upper-case hex digits is recognised.
        input = input.Replace("\U+015F", "ş").Replace("\U+015E", "Ş")
        input = input.Replace("\U+011F", "ğ").Replace("\U+011E", "Ğ")
        input = input.Replace("\U+0131", "ı").Replace("\U+0130", "İ")
        input = input.Replace("\U+00FC", "ü").Replace("\U+00DC", "Ü")
        input = input.Replace("\U+00F6", "ö").Replace("\U+00D6", "Ö")
        input = input.Replace("\U+00E7", "ç").Replace("\U+00C7", "Ç")

        ' The %% codes are replaced after the \U+ escapes; each upper-case code gives the capital
        ' letter and each lower-case code the small one.
        input = input.Replace("%%C", "Ç").Replace("%%c", "ç")
        input = input.Replace("%%G", "Ğ").Replace("%%g", "ğ")
        input = input.Replace("%%I", "İ").Replace("%%i", "ı")
        input = input.Replace("%%O", "Ö").Replace("%%o", "ö")
        input = input.Replace("%%S", "Ş").Replace("%%s", "ş")
        input = input.Replace("%%U", "Ü").Replace("%%u", "ü")

        Return input
    End Function
End Class
