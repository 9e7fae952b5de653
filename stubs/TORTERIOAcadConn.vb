' Replacement of the maker's library TORTERIO.TORTERIOAcadConn: drawing helpers on the AutoCAD API.
Namespace TORTERIO.TORTERIOAcadConn
    Public Module TORTERIOAcTools
        Public Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        ''' <summary>The layer, or Nothing when the drawing lacks it.</summary>
        Public Function getLayerDef(ta As Transaction, db As Database, name As String, mode As OpenMode) As LayerTableRecord
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForRead)
            Return If(lt.Has(name), ta.GetObject(lt(name), mode), Nothing)
        End Function

        ''' <summary>Creates the layer when it is missing; returns its id.</summary>
        Public Function createLayer(ta As Transaction, db As Database, name As String, colorIndex As Integer, trueColor As Integer, lineWeight As Integer,
                                    lineType As String, isPlottable As Boolean, showMessage As Boolean, transparency As Short) As ObjectId
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
            If lt.Has(name) Then Return lt(name)
            Dim lay As New LayerTableRecord With {.Name = name, .Color = Color.FromColorIndex(ColorMethod.ByAci, colorIndex), .LineWeight = lineWeight, .IsPlottable = isPlottable}
            lt.Add(lay)
            ta.AddNewlyCreatedDBObject(lay, True)
            Return lay.ObjectId
        End Function

        ''' <summary>Entities on the layers (';'-separated wildcard patterns); Nothing when none.</summary>
        Public Function getSelectionSet(ed As Editor, layers As String, modelSpaceOnly As Boolean, showMessage As Boolean, prompt As String) As SelectionSet
            Return SelectBy(ed, New TypedValue(DxfCode.LayerName, layers))
        End Function

        ''' <summary>Block references of the named blocks on the layers; an empty list sets no condition.</summary>
        Public Function getSelectionSet_ByBlockNames(ed As Editor, blockNames As String, layers As String, modelSpaceOnly As Boolean, showMessage As Boolean, prompt As String) As SelectionSet
            Return SelectBy(ed, New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.BlockName, blockNames), New TypedValue(DxfCode.LayerName, layers))
        End Function

        Private Function SelectBy(ed As Editor, ParamArray conditions As TypedValue()) As SelectionSet
            Dim res As PromptSelectionResult = ed.SelectAll(New SelectionFilter(
                conditions.Where(Function(c) CStr(c.Value) <> "").Select(Function(c) New TypedValue(c.TypeCode, CStr(c.Value).Replace(";", ","))).ToArray()))
            Return If(res.Status = PromptStatus.OK, res.Value, Nothing)
        End Function

        Public Function SelectionSet_to_DBObjectCollection(ss As SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
            If ss Is Nothing Then Return Nothing
            Dim objs As New DBObjectCollection
            For Each id As ObjectId In ss.GetObjectIds()
                objs.Add(ta.GetObject(id, mode))
            Next
            Return objs
        End Function

        ''' <summary>
        ''' Inserts a block, given by name or by the path of a drawing named like it, which then
        ''' defines the block when it is missing. Reports a failure and returns ObjectId.Null.
        ''' </summary>
        Public Function BlockRefInsert(ta As Transaction, doc As Document, space As BlockTableRecord, block As String, position As Point3d, layerId As ObjectId,
                                       scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As MsgTypes) As ObjectId
            Try
                Dim name As String = Path.GetFileNameWithoutExtension(block)
                Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite)
                If Not bt.Has(name) Then
                    Dim src As New Database(False, True)
                    src.ReadDwgFile(block, FileShare.Read, False, "")
                    Dim def As New BlockTableRecord With {.Name = name}
                    bt.Add(def)
                    Dim ids As New ObjectIdCollection
                    For Each id As ObjectId In getModelSpace(ta, src, OpenMode.ForRead)
                        ids.Add(id)
                    Next
                    src.WblockCloneObjects(ids, def.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
                End If
                If space Is Nothing Then space = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
                Dim br As New BlockReference(position, bt(name)) With {.ScaleFactors = scale, .Rotation = rotation}
                space.AppendEntity(br)
                br.LayerId = layerId
                If withAttributes Then
                    For Each id As ObjectId In CType(ta.GetObject(bt(name), OpenMode.ForRead), BlockTableRecord)
                        Dim def As AttributeDefinition = TryCast(ta.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                        If def IsNot Nothing Then br.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = def.Tag, .TextString = def.TextString, .Rotation = rotation})
                    Next
                End If
                Return br.ObjectId
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error inserting block / Fehler beim Einfügen von Block (" & block & ")", ex, msgType)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>The attribute with the tag, in any case, or Nothing.</summary>
        Public Function BlockRefGetAttRef(ta As Transaction, atts As AttributeCollection, tag As String, mode As OpenMode) As AttributeReference
            For Each id As ObjectId In atts
                Dim att As AttributeReference = ta.GetObject(id, mode)
                If String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return att
            Next
            Return Nothing
        End Function

        Public Function BlockRefGetAttValue(ta As Transaction, atts As AttributeCollection, tag As String) As String
            Dim att As AttributeReference = BlockRefGetAttRef(ta, atts, tag, OpenMode.ForRead)
            Return If(att Is Nothing, "", att.TextString)
        End Function
    End Module

    Public Module TORTERIOAcConn
        Public Sub AcSendMessage(text As String, newLine As Boolean, showMessageBox As Boolean, writeLog As Boolean)
            Console.WriteLine(text)
        End Sub
    End Module

    Public Module TORTERIOAcHatch
        ''' <summary>A new closed polyline per boundary loop, not yet in the drawing.</summary>
        Public Function getHatchOutlines(ta As Transaction, hatch As Hatch, tolerance As Double) As DBObjectCollection
            Dim outline As New Polyline With {.Closed = True, .Layer = hatch.Layer}
            For i As Integer = 0 To hatch.Pts.Count - 1
                outline.AddVertexAt(i, New Point2d(hatch.Pts(i).X, hatch.Pts(i).Y), 0, 0, 0)
            Next
            Return New DBObjectCollection From {outline}
        End Function
    End Module
End Namespace
