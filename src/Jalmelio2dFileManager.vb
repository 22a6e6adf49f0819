Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.IO

Public Class Jalmelio2dFileManager

    Private Shared _options As JsonSerializerOptions

    ''' <summary>Kayıt sırasında atlanan entity tiplerini loglamak için (sadece ilk kayıt)</summary>
    Public Shared ReadOnly SkippedLog As New List(Of String)
    ''' <summary>Kayıt sırasında atlanan entity tiplerin sayacı</summary>
    Public Shared ReadOnly SkippedCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ' ── Binary .sat2d Format Sabitleri ──────────────────────────
    ''' <summary>Dosya başındaki sihirli imza: "SAT2D" ASCII</summary>
    Private Shared ReadOnly Sat2dMagic As Byte() = {&H53, &H41, &H54, &H32, &H44} ' "SAT2D"
    ''' <summary>Mevcut binary format sürümü</summary>
    Private Const Sat2dVersion As Byte = 1
    ''' <summary>Sıkıştırma tipi: 1 = GZip</summary>
    Private Const Sat2dCompressionGZip As Byte = 1

    ''' <summary>
    ''' Jalmelio2d format projelerini diske kaydeder (JSON formatı - İnsan tarafından okunabilir).
    ''' </summary>
    Public Shared Sub Save(filePath As String, entities As List(Of Entity), layerManager As LayerManager, activeLayerName As String, currentUnits As String)
        SkippedLog.Clear()
        SkippedCounts.Clear()
        Dim drawing As Jalmelio2dDrawing = BuildDrawing(entities, layerManager, activeLayerName, currentUnits)

        Dim jsonString As String = JsonSerializer.Serialize(drawing, _options)
        File.WriteAllText(filePath, jsonString)

        ReportSkipped()
    End Sub

    ''' <summary>
    ''' Jalmelio2d format projelerini diskten okur (JSON formatı).
    ''' </summary>
    Public Shared Function Load(filePath As String) As Jalmelio2dDrawing
        Dim jsonString As String = File.ReadAllText(filePath)
        Return JsonSerializer.Deserialize(Of Jalmelio2dDrawing)(jsonString, _options)
    End Function

    Private Shared _compactOptions As JsonSerializerOptions

    Shared Sub New()
        _options = New JsonSerializerOptions With {
            .WriteIndented = True,
            .PropertyNameCaseInsensitive = True,
            .IncludeFields = False
        }
        _options.Converters.Add(New JsonStringEnumConverter())
        _compactOptions = New JsonSerializerOptions With {
            .WriteIndented = False,
            .PropertyNameCaseInsensitive = True,
            .IncludeFields = False,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        }
        _compactOptions.Converters.Add(New JsonStringEnumConverter())
    End Sub

    ''' <summary>
    ''' Jalmelio2d format projelerini GZip sıkıştırılmış binary formatta kaydeder (.sat2d).
    ''' Dosya yapısı (12-byte başlık + GZip JSON gövdesi):
    '''   [0..4]  = "SAT2D" (5-byte magic)
    '''   [5]     = Sürüm (1 byte)
    '''   [6]     = Sıkıştırma tipi (1 = GZip, 1 byte)
    '''   [7..11] = Rezerve (5 byte)
    '''   [12..]  = GZip sıkıştırılmış kompakt (girintilenmemiş) JSON
    ''' </summary>
    Public Shared Sub SaveSat2d(filePath As String, entities As List(Of Entity), layerManager As LayerManager, activeLayerName As String, currentUnits As String)
        SkippedLog.Clear()
        SkippedCounts.Clear()
        Dim drawing As Jalmelio2dDrawing = BuildDrawing(entities, layerManager, activeLayerName, currentUnits)

        Dim jsonBytes As Byte() = JsonSerializer.SerializeToUtf8Bytes(drawing, _compactOptions)

        Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
            fs.Write(Sat2dMagic, 0, Sat2dMagic.Length)
            fs.WriteByte(Sat2dVersion)
            fs.WriteByte(Sat2dCompressionGZip)
            fs.Write(New Byte(4) {}, 0, 5) ' rezerve 5 byte
            Using gz As New Compression.GZipStream(fs, Compression.CompressionLevel.Optimal, True)
                gz.Write(jsonBytes, 0, jsonBytes.Length)
            End Using
        End Using

        ReportSkipped()
    End Sub

    ''' <summary>
    ''' GZip sıkıştırılmış binary .sat2d formatını okur.
    ''' </summary>
    Public Shared Function LoadSat2d(filePath As String) As Jalmelio2dDrawing
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            ' Magic bytes kontrolü
            Dim magic As Byte() = New Byte(4) {}
            If fs.Read(magic, 0, 5) <> 5 Then Throw New InvalidDataException("Dosya çok kısa, geçerli bir .sat2d değil.")
            For i As Integer = 0 To 4
                If magic(i) <> Sat2dMagic(i) Then Throw New InvalidDataException("Geçersiz .sat2d dosyası (magic bytes uyuşmuyor).")
            Next

            ' Sürüm ve sıkıştırma tipi oku
            Dim version As Integer = fs.ReadByte()
            If version <> Sat2dVersion Then Throw New InvalidDataException($"Desteklenmeyen .sat2d sürümü: {version}")

            Dim compressionType As Integer = fs.ReadByte()
            If compressionType <> Sat2dCompressionGZip Then Throw New InvalidDataException($"Desteklenmeyen sıkıştırma türü: {compressionType}")

            ' Rezerve alanları atla (5 byte)
            fs.Seek(5, SeekOrigin.Current)

            ' GZip gövdesini aç, belleğe kopyala, JSON'u parse et
            Dim jsonBytes As Byte()
            Using gz As New Compression.GZipStream(fs, Compression.CompressionMode.Decompress, True)
                Using ms As New MemoryStream()
                    gz.CopyTo(ms)
                    jsonBytes = ms.ToArray()
                End Using
            End Using

            Return JsonSerializer.Deserialize(Of Jalmelio2dDrawing)(jsonBytes, _compactOptions)
        End Using
    End Function

    ''' <summary>
    ''' Ortak çizim nesnesini oluşturur. Save ve SaveSat2d her ikisi de bunu kullanır.
    ''' </summary>
    Private Shared Function BuildDrawing(entities As List(Of Entity), layerManager As LayerManager, activeLayerName As String, currentUnits As String) As Jalmelio2dDrawing
        Dim drawing As New Jalmelio2dDrawing With {
            .Units = currentUnits,
            .ActiveLayer = activeLayerName,
            .ActiveTextStyleName = If(TextStyleManager.Instance.ActiveStyle IsNot Nothing, TextStyleManager.Instance.ActiveStyle.Name, "Standart")
        }

        If layerManager IsNot Nothing Then
            For Each layer In layerManager.TumKatmanlar
                drawing.Layers.Add(New Jalmelio2dLayer With {
                    .Name = layer.Name,
                    .ColorArgb = layer.Color.ToArgb(),
                    .LineWeight = layer.LineWeight,
                    .LineType = layer.LineType,
                    .IsVisible = layer.LayerVisible,
                    .IsLocked = layer.Locked,
                    .IsFrozen = layer.Frozen
                })
            Next
        End If

        If TextStyleManager.Instance IsNot Nothing Then
            For Each textStyle In TextStyleManager.Instance.Styles
                drawing.TextStyles.Add(textStyle)
            Next
        End If

        If entities IsNot Nothing Then
            For Each ent In entities
                Dim ae = SerializeEntity(ent)
                If ae IsNot Nothing Then drawing.Entities.Add(ae)
            Next
        End If

        Return drawing
    End Function

    ''' <summary>
    ''' Atlanan entity tiplerinin özetini hazırlar
    ''' </summary>
    Private Shared Sub ReportSkipped()
        If SkippedCounts.Count > 0 Then
            Dim report As New System.Text.StringBuilder
            report.AppendLine("=== Jalmelio2d Kayıt — Atlanan Entity Özeti ===")
            Dim total As Integer = 0
            For Each kvp In SkippedCounts.OrderByDescending(Function(x) x.Value)
                report.AppendLine($"{kvp.Key}: {kvp.Value}")
                total += kvp.Value
            Next
            report.AppendLine($"TOPLAM ATLANAN: {total}")
        End If
    End Sub

    ''' <summary>
    ''' Bir Entity nesnesini serileştirilebilir Jalmelio2dEntity nesnesine dönüştürür.
    ''' </summary>
    Private Shared Function SerializeEntity(ent As Entity) As Jalmelio2dEntity
        If ent Is Nothing Then Return Nothing

        Dim ae As New Jalmelio2dEntity
        Dim data As New Dictionary(Of String, Object)
        Dim entType As String = ent.GetType().Name

        Try
            Select Case True
                Case TypeOf ent Is LineEntity
                    Dim l = DirectCast(ent, LineEntity)
                    data("StartX") = l.StartPoint.X : data("StartY") = l.StartPoint.Y
                    data("EndX") = l.EndPoint.X : data("EndY") = l.EndPoint.Y
                Case TypeOf ent Is ArcEntity
                    Dim a = DirectCast(ent, ArcEntity)
                    data("CenterX") = a.CenterPoint.X : data("CenterY") = a.CenterPoint.Y
                    data("Radius") = a.Radius : data("StartAngle") = a.StartAngle : data("EndAngle") = a.EndAngle
                Case TypeOf ent Is CircleEntity
                    Dim c = DirectCast(ent, CircleEntity)
                    data("CenterX") = c.CenterPoint.X : data("CenterY") = c.CenterPoint.Y : data("Radius") = c.Radius
                Case TypeOf ent Is EllipseEntity
                    Dim el = DirectCast(ent, EllipseEntity)
                    data("CenterX") = el.CenterPoint.X : data("CenterY") = el.CenterPoint.Y
                    data("MajorAxisX") = el.MajorAxisEndPoint.X : data("MajorAxisY") = el.MajorAxisEndPoint.Y
                    data("MinorAxisRatio") = el.MinorAxisRatio
                    data("StartAngle") = el.StartAngle : data("EndAngle") = el.EndAngle
                Case TypeOf ent Is RectangleEntity
                    Dim r = DirectCast(ent, RectangleEntity)
                    data("X") = r.WorldRect.X : data("Y") = r.WorldRect.Y
                    data("Width") = r.WorldRect.Width : data("Height") = r.WorldRect.Height
                Case TypeOf ent Is PolylineEntity
                    Dim p = DirectCast(ent, PolylineEntity)
                    Dim pts As New List(Of Single())
                    For Each pt In p.Points : pts.Add({pt.X, pt.Y}) : Next
                    data("Points") = pts : data("IsClosed") = p.IsClosed
                Case TypeOf ent Is PolygonEntity
                    Dim pg = DirectCast(ent, PolygonEntity)
                    data("CenterX") = pg.CenterPoint.X : data("CenterY") = pg.CenterPoint.Y
                    data("Radius") = pg.Radius : data("Sides") = pg.Sides
                    data("RotationAngle") = pg.RotationAngle : data("IsInscribed") = pg.IsInscribed
                Case TypeOf ent Is MultilineEntity
                    Dim m = DirectCast(ent, MultilineEntity)
                    Dim pts As New List(Of Single())
                    For Each pt In m.ScreenPoints : pts.Add({pt.X, pt.Y}) : Next
                    data("Points") = pts : data("OffsetDistance") = m.OffsetDistance : data("NumberOfLines") = m.NumberOfLines
                Case TypeOf ent Is SplineEntity
                    Dim s = DirectCast(ent, SplineEntity)
                    Dim controlPts As New List(Of Single())
                    For Each pt In s.ControlPoints : controlPts.Add({pt.X, pt.Y}) : Next
                    data("ControlPoints") = controlPts : data("Degree") = s.Degree : data("IsClosed") = s.IsClosed
                    ' v5.0: Knot vektörü ve fit noktaları serializasyon
                    Dim knotsList As New List(Of Single)
                    If s.Knots IsNot Nothing Then
                        For Each k In s.Knots : knotsList.Add(k) : Next
                    End If
                    data("Knots") = knotsList

                    Dim fitPts As New List(Of Single())
                    If s.FitPoints IsNot Nothing Then
                        For Each pt In s.FitPoints : fitPts.Add({pt.X, pt.Y}) : Next
                    End If
                    data("FitPoints") = fitPts
                Case TypeOf ent Is PointEntity
                    Dim pt = DirectCast(ent, PointEntity)
                    data("PositionX") = pt.Position.X : data("PositionY") = pt.Position.Y
                Case TypeOf ent Is HatchEntity
                    Dim h = DirectCast(ent, HatchEntity)
                    Dim pts As New List(Of Single())
                    For Each pt In h.BoundaryPoints : pts.Add({pt.X, pt.Y}) : Next
                    data("BoundaryPoints") = pts
                    data("HatchPattern") = If(h.HatchPattern, "SOLID")
                    ' İlk halka dış sınır, sonrakiler adalar (boşluklar)
                    Dim loops As New List(Of List(Of Single()))
                    For Each lp In h.BoundaryLoops
                        loops.Add(lp.Select(Function(pt) New Single() {pt.X, pt.Y}).ToList())
                    Next
                    data("BoundaryLoops") = loops
                    data("PatternScale") = h.PatternScale : data("PatternAngle") = h.PatternAngle
                Case TypeOf ent Is TextEntity AndAlso TypeOf ent IsNot MTextEntity
                    Dim t = DirectCast(ent, TextEntity)
                    data("PositionX") = t.Position.X : data("PositionY") = t.Position.Y
                    data("Text") = t.TextString : data("Height") = t.TextHeight
                    data("FontFamily") = If(t.FontFamily, "Arial")
                    data("Rotation") = t.Rotation : data("Alignment") = CInt(t.Alignment)
                Case TypeOf ent Is MTextEntity
                    Dim mt = DirectCast(ent, MTextEntity)
                    data("PositionX") = mt.Position.X : data("PositionY") = mt.Position.Y
                    data("Text") = mt.TextString : data("Height") = mt.TextHeight
                    data("FontFamily") = If(mt.FontFamily, "Arial")
                    data("Rotation") = mt.Rotation : data("Alignment") = CInt(mt.Alignment)
                    data("LineSpacingFactor") = mt.LineSpacingFactor
                    data("MTextWidth") = mt.MTextWidth : data("AttachmentPoint") = mt.AttachmentPoint
                Case TypeOf ent Is LinearDimensionEntity
                    Dim d = DirectCast(ent, LinearDimensionEntity)
                    data("StartX") = d.StartPoint.X : data("StartY") = d.StartPoint.Y
                    data("EndX") = d.EndPoint.X : data("EndY") = d.EndPoint.Y
                    data("Offset") = d.DimensionLineOffset
                    data("Orientation") = If(d.DimensionOrientation, "aligned")
                    data("TextHeight") = d.TextHeight
                    data("TextOverride") = If(d.TextOverride, "")
                    data("DimensionStyleName") = If(d.DimensionStyleName, "Plan (1/50)")
                    If d.TextPositionOverride.HasValue Then
                        data("TextPosX") = d.TextPositionOverride.Value.X
                        data("TextPosY") = d.TextPositionOverride.Value.Y
                    End If
                Case TypeOf ent Is AlignedDimensionEntity
                    Dim d = DirectCast(ent, AlignedDimensionEntity)
                    data("ScreenStartX") = d.ScreenStart.X
                    data("ScreenStartY") = d.ScreenStart.Y
                    data("ScreenEndX") = d.ScreenEnd.X
                    data("ScreenEndY") = d.ScreenEnd.Y
                    data("Offset") = d.DimensionLineOffset
                    data("TextHeight") = d.TextHeight
                    data("TextOverride") = If(d.TextOverride, "")
                    data("DimensionStyleName") = If(d.DimensionStyleName, "Plan (1/50)")
                    If d.TextPositionOverride.HasValue Then
                        data("TextPosX") = d.TextPositionOverride.Value.X
                        data("TextPosY") = d.TextPositionOverride.Value.Y
                    End If
                Case TypeOf ent Is AngularDimensionEntity
                    Dim d = DirectCast(ent, AngularDimensionEntity)
                    data("VertexX") = d.VertexPoint.X
                    data("VertexY") = d.VertexPoint.Y
                    data("Ray1X") = d.Ray1Point.X
                    data("Ray1Y") = d.Ray1Point.Y
                    data("Ray2X") = d.Ray2Point.X
                    data("Ray2Y") = d.Ray2Point.Y
                    data("ArcRadius") = d.ArcRadius
                    data("TextHeight") = d.TextHeight
                    data("TextOverride") = If(d.TextOverride, "")
                    data("DimensionStyleName") = If(d.DimensionStyleName, "Plan (1/50)")
                    If d.TextPositionOverride.HasValue Then
                        data("TextPosX") = d.TextPositionOverride.Value.X
                        data("TextPosY") = d.TextPositionOverride.Value.Y
                    End If
                Case TypeOf ent Is BlockEntity
                    Dim b = DirectCast(ent, BlockEntity)
                    data("BlockName") = If(b.BlockName, "")
                    data("InsertionX") = b.InsertionPoint.X : data("InsertionY") = b.InsertionPoint.Y
                    data("ScaleX") = b.ScaleX : data("ScaleY") = b.ScaleY : data("Rotation") = b.Rotation
                    data("BlockBaseX") = b.BlockBasePoint.X : data("BlockBaseY") = b.BlockBasePoint.Y
                    Dim childAEs As New List(Of Jalmelio2dEntity)
                    If b.Entities IsNot Nothing Then
                        For Each childEnt In b.Entities
                            Dim childAe = SerializeEntity(childEnt)
                            If childAe IsNot Nothing Then childAEs.Add(childAe)
                        Next
                    End If
                    data("Entities") = childAEs
                Case Else
                    ' Bilinmeyen entity'leri sessizce yutma — say ve logla.
                    ' Sessiz veri kaybı kullanıcı için çok tehlikeli ve izlenemez.
                    If SkippedCounts.ContainsKey(entType) Then
                        SkippedCounts(entType) += 1
                    Else
                        SkippedCounts(entType) = 1
                    End If
                    If SkippedLog.Count < 20 Then
                        SkippedLog.Add($"{entType} (Layer={ent.Layer})")
                    End If
                    Return Nothing
            End Select
        Catch ex As Exception
            ' Hata durumunda da atlanan olarak say
            If SkippedCounts.ContainsKey(entType) Then
                SkippedCounts(entType) += 1
            Else
                SkippedCounts(entType) = 1
            End If
            If SkippedLog.Count < 20 Then
                SkippedLog.Add($"{entType} (Layer={ent.Layer}): {ex.Message}")
            End If
            Return Nothing
        End Try

        ae.Type = entType : ae.Layer = ent.Layer : ae.Color = ent.Color : ae.LineType = ent.LineType
        ae.LineWeight = ent.LineWeight : ae.LineWeightIsByLayer = ent.LineWeightIsByLayer
        ae.Data = data
        Return ae
    End Function

    ''' <summary>
    ''' Jalmelio2dEntity nesnesini hydrate ederek gerçek bir Entity sınıfına dönüştürür.
    ''' </summary>
    Public Shared Function DeserializeEntity(ae As Jalmelio2dEntity) As Entity
        If ae Is Nothing Then Return Nothing
        Dim ent As Entity = Nothing

        Dim getF = Function(key As String) As Single
                       If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                           Dim je = DirectCast(ae.Data(key), JsonElement)
                           If je.ValueKind = JsonValueKind.Number Then Return je.GetSingle()
                       End If
                       Return 0.0F
                   End Function

        Dim getI = Function(key As String) As Integer
                       If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                           Dim je = DirectCast(ae.Data(key), JsonElement)
                           If je.ValueKind = JsonValueKind.Number Then Return je.GetInt32()
                       End If
                       Return 0
                   End Function

        Dim getS = Function(key As String) As String
                       If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                           Dim je = DirectCast(ae.Data(key), JsonElement)
                           If je.ValueKind = JsonValueKind.String Then Return je.GetString()
                       End If
                       Return ""
                   End Function

        Dim getB = Function(key As String) As Boolean
                       If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                           Dim je = DirectCast(ae.Data(key), JsonElement)
                           If je.ValueKind = JsonValueKind.True Then Return True
                           If je.ValueKind = JsonValueKind.False Then Return False
                       End If
                       Return False
                   End Function

        ' v5.0: Eksik deserializasyon için yeni yardımcı fonksiyonlar
        Dim getPtList = Function(key As String) As List(Of PointF)
                            Dim res As New List(Of PointF)
                            If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                                Dim je = DirectCast(ae.Data(key), JsonElement)
                                If je.ValueKind = JsonValueKind.Array Then
                                    For Each arr In je.EnumerateArray()
                                        If arr.ValueKind = JsonValueKind.Array AndAlso arr.GetArrayLength() >= 2 Then
                                            res.Add(New PointF(arr(0).GetSingle(), arr(1).GetSingle()))
                                        End If
                                    Next
                                End If
                            End If
                            Return res
                        End Function

        Dim getList = Function(key As String) As List(Of Single)
                          Dim res As New List(Of Single)
                          If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(key) AndAlso TypeOf ae.Data(key) Is JsonElement Then
                              Dim je = DirectCast(ae.Data(key), JsonElement)
                              If je.ValueKind = JsonValueKind.Array Then
                                  For Each item In je.EnumerateArray()
                                      If item.ValueKind = JsonValueKind.Number Then res.Add(item.GetSingle())
                                  Next
                              End If
                          End If
                          Return res
                      End Function

        Dim getNullPt = Function(keyX As String, keyY As String) As PointF?
                            If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey(keyX) AndAlso TypeOf ae.Data(keyX) Is JsonElement AndAlso
                               ae.Data.ContainsKey(keyY) AndAlso TypeOf ae.Data(keyY) Is JsonElement Then
                                Dim jx = DirectCast(ae.Data(keyX), JsonElement)
                                Dim jy = DirectCast(ae.Data(keyY), JsonElement)
                                If jx.ValueKind = JsonValueKind.Number AndAlso jy.ValueKind = JsonValueKind.Number Then
                                    Return New PointF(jx.GetSingle(), jy.GetSingle())
                                End If
                            End If
                            Return Nothing
                        End Function

        Try
            Select Case ae.Type
                Case "LineEntity"
                    ent = New LineEntity(New PointF(getF("StartX"), getF("StartY")), New PointF(getF("EndX"), getF("EndY")))
                Case "ArcEntity"
                    ent = New ArcEntity(New PointF(getF("CenterX"), getF("CenterY")), getF("Radius"), getF("StartAngle"), getF("EndAngle"))
                Case "CircleEntity"
                    ent = New CircleEntity(New PointF(getF("CenterX"), getF("CenterY")), getF("Radius"))
                Case "EllipseEntity"
                    ' MajorAxisRadians constructor'ı burada kullanılıyor, sonrası için StartAngle/EndAngle apply edilecek
                    Dim el = New EllipseEntity(New PointF(getF("CenterX"), getF("CenterY")),
                                               New PointF(getF("MajorAxisX"), getF("MajorAxisY")),
                                               getF("MinorAxisRatio"), 0, 360)
                    el.StartAngle = getF("StartAngle")
                    el.EndAngle = getF("EndAngle")
                    If el.EndAngle = 0 AndAlso el.StartAngle = 0 Then el.EndAngle = 360
                    ent = el

                Case "RectangleEntity"
                    ent = New RectangleEntity(New RectangleF(getF("X"), getF("Y"), getF("Width"), getF("Height")))
                Case "PolylineEntity"
                    Dim pl = New PolylineEntity(getPtList("Points"), False)
                    pl.IsClosed = getB("IsClosed")
                    ent = pl
                Case "PolygonEntity"
                    Dim sides = getI("Sides")
                    If sides < 3 Then sides = 6 ' Default degerleri garanti et
                    Dim radius = getF("Radius")
                    If radius <= 0.0001F Then radius = 10
                    Dim pg = New PolygonEntity(New PointF(getF("CenterX"), getF("CenterY")), radius, sides, getF("RotationAngle"))
                    ' IsInscribed icin ozel handling
                    If ae.Data IsNot Nothing AndAlso ae.Data.ContainsKey("IsInscribed") AndAlso TypeOf ae.Data("IsInscribed") Is JsonElement Then
                        Dim je = DirectCast(ae.Data("IsInscribed"), JsonElement)
                        If je.ValueKind = JsonValueKind.True Then
                            pg.IsInscribed = True
                        ElseIf je.ValueKind = JsonValueKind.False Then
                            pg.IsInscribed = False
                        Else
                            pg.IsInscribed = True ' default
                        End If
                    End If
                    ent = pg
                Case "MultilineEntity"
                    Dim offset = getF("OffsetDistance")
                    If offset <= 0 Then offset = 0.2F
                    Dim lines = getI("NumberOfLines")
                    If lines < 2 Then lines = 2
                    ent = New MultilineEntity(getPtList("Points"), offset, lines, "Center")
                Case "SplineEntity"
                    Dim sp = New SplineEntity(getPtList("ControlPoints"), getI("Degree"))
                    sp.IsClosed = getB("IsClosed")
                    Dim knots = getList("Knots")
                    If knots.Count > 0 Then sp.Knots = knots
                    Dim fit = getPtList("FitPoints")
                    If fit.Count > 0 Then sp.FitPoints = fit
                    sp.InvalidateCache() ' Spline için cache'yi yeniden hesaplamaya zorla
                    ent = sp
                Case "PointEntity"
                    ent = New PointEntity(New PointF(getF("PositionX"), getF("PositionY")))
                Case "HatchEntity"
                    ' Halkaları (adalarla) yazılmış dosyalar onlarla, eskiler yalnız sınır noktalarıyla açılır
                    Dim loops As New List(Of List(Of PointF))
                    Dim loopsEl As Object = Nothing
                    If ae.Data IsNot Nothing AndAlso ae.Data.TryGetValue("BoundaryLoops", loopsEl) AndAlso TypeOf loopsEl Is JsonElement Then
                        For Each lp In DirectCast(loopsEl, JsonElement).EnumerateArray()
                            loops.Add(lp.EnumerateArray().Select(Function(pt) New PointF(pt(0).GetSingle(), pt(1).GetSingle())).ToList())
                        Next
                    End If
                    Dim h = If(loops.Count > 0, New HatchEntity(loops), New HatchEntity(getPtList("BoundaryPoints")))
                    h.HatchPattern = getS("HatchPattern")
                    If String.IsNullOrEmpty(h.HatchPattern) Then h.HatchPattern = "SOLID"
                    If getF("PatternScale") > 0.0F Then h.PatternScale = getF("PatternScale")
                    If ae.Data?.ContainsKey("PatternAngle") Then h.PatternAngle = getF("PatternAngle")
                    ent = h
                Case "TextEntity"
                    Dim t = New TextEntity(New PointF(getF("PositionX"), getF("PositionY")), getS("Text"))
                    t.TextHeight = getF("Height")
                    t.FontFamily = getS("FontFamily")
                    If String.IsNullOrEmpty(t.FontFamily) Then t.FontFamily = "Arial"
                    t.Rotation = getF("Rotation")
                    t.Alignment = CType(getI("Alignment"), TextEntity.TextAlignment)
                    ent = t
                Case "MTextEntity"
                    Dim mt = New MTextEntity(New PointF(getF("PositionX"), getF("PositionY")), getS("Text"))
                    mt.TextHeight = getF("Height")
                    mt.FontFamily = getS("FontFamily")
                    If String.IsNullOrEmpty(mt.FontFamily) Then mt.FontFamily = "Arial"
                    mt.Rotation = getF("Rotation")
                    mt.Alignment = CType(getI("Alignment"), TextEntity.TextAlignment)
                    mt.LineSpacingFactor = getF("LineSpacingFactor")
                    If mt.LineSpacingFactor < 0.01F Then mt.LineSpacingFactor = 1.0F
                    mt.MTextWidth = getF("MTextWidth")
                    mt.AttachmentPoint = getI("AttachmentPoint")
                    ent = mt
                Case "LinearDimensionEntity"
                    Dim d = New LinearDimensionEntity(New PointF(getF("StartX"), getF("StartY")),
                                                      New PointF(getF("EndX"), getF("EndY")))
                    d.DimensionLineOffset = getF("Offset")
                    d.DimensionOrientation = If(String.IsNullOrEmpty(getS("Orientation")), "aligned", getS("Orientation"))
                    d.TextHeight = getF("TextHeight")
                    d.TextOverride = getS("TextOverride")
                    Dim dsn = getS("DimensionStyleName")
                    If Not String.IsNullOrEmpty(dsn) Then d.DimensionStyleName = dsn
                    d.TextPositionOverride = getNullPt("TextPosX", "TextPosY")
                    ent = d
                Case "AlignedDimensionEntity"
                    Dim al = New AlignedDimensionEntity(New PointF(getF("ScreenStartX"), getF("ScreenStartY")),
                                                 New PointF(getF("ScreenEndX"), getF("ScreenEndY")))
                    al.ScreenEnd = New PointF(getF("ScreenEndX"), getF("ScreenEndY"))
                    If ae.Data?.ContainsKey("Offset") Then al.DimensionLineOffset = getF("Offset")
                    Dim th = getF("TextHeight")
                    If th > 0.0F Then al.TextHeight = th
                    al.TextOverride = getS("TextOverride")
                    Dim dsn = getS("DimensionStyleName")
                    If Not String.IsNullOrEmpty(dsn) Then al.DimensionStyleName = dsn
                    al.TextPositionOverride = getNullPt("TextPosX", "TextPosY")
                    ent = al
                Case "AngularDimensionEntity"
                    Dim arcR = getF("ArcRadius")
                    If arcR <= 0.0001F Then arcR = 2.0F
                    Dim ad = New AngularDimensionEntity(
                        New PointF(getF("VertexX"), getF("VertexY")),
                        New PointF(getF("Ray1X"), getF("Ray1Y")),
                        New PointF(getF("Ray2X"), getF("Ray2Y")),
                        arcR)
                    Dim th = getF("TextHeight")
                    If th > 0.0F Then ad.TextHeight = th
                    ad.TextOverride = getS("TextOverride")
                    Dim dsn = getS("DimensionStyleName")
                    If Not String.IsNullOrEmpty(dsn) Then ad.DimensionStyleName = dsn
                    ' Ozellestirilmis metin konumu (null ise nothing burada)
                    ad.TextPositionOverride = getNullPt("TextPosX", "TextPosY")
                    ent = ad
                Case "BlockEntity"
                    Dim b = New BlockEntity()
                    b.BlockName = getS("BlockName")
                    b.InsertionPoint = New PointF(getF("InsertionX"), getF("InsertionY"))
                    Dim sx = getF("ScaleX")
                    Dim sy = getF("ScaleY")
                    b.ScaleX = If(sx = 0, 1.0F, sx)
                    b.ScaleY = If(sy = 0, 1.0F, sy)
                    b.Rotation = getF("Rotation")
                    b.BlockBasePoint = New PointF(getF("BlockBaseX"), getF("BlockBaseY"))
                    If ae.Data.ContainsKey("Entities") AndAlso TypeOf ae.Data("Entities") Is JsonElement Then
                        Dim je = DirectCast(ae.Data("Entities"), JsonElement)
                        If je.ValueKind = JsonValueKind.Array Then
                            For Each item In je.EnumerateArray()
                                Dim childData = JsonSerializer.Deserialize(Of Jalmelio2dEntity)(item.GetRawText(), _options)
                                Dim childEnt = DeserializeEntity(childData)
                                If childEnt IsNot Nothing Then b.Entities.Add(childEnt)
                            Next
                        End If
                    End If
                    ent = b
                Case Else
                    ' Bilinmeyen entity tiplerini sessizce yutma — uyarı göster
                    MessageBox.Show($"Entity okuma hatası ({ae.Type}): Bu entity tipi desteklenmiyor ve bu dosya sürümünden farklı bir sürümle oluşturulmuş olabilir." & vbCrLf &
                                    "Entity atlandı.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing
            End Select
        Catch ex As Exception
            MessageBox.Show($"Entity okuma hatası ({ae.Type}): {ex.Message}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

        ' Ortak özellikleri (katman, renk, çizgi tipi vb.) her zaman yansıt
        If ent IsNot Nothing Then
            ent.Layer = ae.Layer
            ent.Color = ae.Color
            ent.LineType = ae.LineType
            ent.LineWeight = ae.LineWeight
            ent.LineWeightIsByLayer = ae.LineWeightIsByLayer
        End If
        Return ent
    End Function
End Class
