' Imports entities from every attached external reference of the active drawing into its model
' space, keeping only objects on chosen source layers and optionally moving them to destination
' layers. executeFunction walks the model space and, for each block reference whose block is an
' external reference with a path, calls LoadFromFile in a fresh transaction and commits after it.
' LoadFromFile reads the referenced file into a side database, clones the matching entities, moves
' them by the reference's block transform, remaps their layers and erases clones outside an
' enabled spatial clip, using CheckClip for the test. The three configuration properties supply
' the layer lists and the hatch switch, and layers that were locked are unlocked for the run and
' relocked by name at the end.
Option Explicit On

Imports Autodesk.AutoCAD.Runtime
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports modAcad = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


<System.Serializable()>
Public Class AcScriptObjects_XRefImp
    Inherits CBoxBase
#Region "implementation of parent class"

#Region "Main sub class Properties (override in subclass)"
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2017-10-09"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2018-10-30"
        End Get
    End Property
    ''' <summary>
    ''' Any language code beginning with "DE", in any case, selects the German text; every other
    ''' code gets the English one, and the same test is used throughout the class.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XRef Objekte importieren - über Layerfilter"
            Else
                Return "XRef objects import - by layerfilter"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XRef Objekte importieren - über Layerfilter"
            Else
                Return "XRef objects import - by layerfilter"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADXREF(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XRef Objekte importieren - über Layerfilter"
            Else
                Return "XRef objects import - by layerfilter"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim Beschreibung As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Beschreibung = "Diese Funktion importiert Objekte aus einen XRef basierend auf Layerangabe(n)."
            Beschreibung &= vbCrLf & "Quell- und Ziellayer können dabei definiert werden, auch mit Mehrfachangaben."
            Beschreibung &= vbCrLf & "z.B. 'GG;GN' ==> 'GSTGRENZE;GSTNUMMER' bedeutet:"
            Beschreibung &= vbCrLf & "   hole alles aus XRef Layer GG und lege es in der aktuellen DWG auf Layer GSTGRENZE ab"
            Beschreibung &= vbCrLf & "   hole alles aus XRef Layer GN und lege es in der aktuellen DWG auf Layer GSTNUMMER ab"
        Else
            Beschreibung = "This function imports objects from an XRef based on layer-filter."
            Beschreibung &= vbCrLf & "Source- and destination-layers can be defined, also with multiple name setting."
            Beschreibung &= vbCrLf & "E.g. 'PB;PN' ==> 'PARC_BORDER;PARC_NUMBER' has the meaning:"
            Beschreibung &= vbCrLf & "   tranfer all objects from XRef layer 'PB' and save it in the current drawing to layer 'PARC_BORDER'"
            Beschreibung &= vbCrLf & "   tranfer all objects from XRef layer 'PN' and save it in the current drawing to layer 'PARC_NUMBER'"
        End If
        Return Beschreibung
    End Function
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
#End Region
#Region "init"
    ''' <summary>
    ''' The Try body cannot throw, so this always returns True whatever the path.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function
#End Region
#End Region

#Region "execution function"
    ''' <summary>
    ''' Import XRef Objekte ("Vermarkungsdaten")
    ''' - Layer-Namen-Übersetzungstabelle beachten
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        ' Work runs only when IsActivated accepts the executing assembly; otherwise a
        ' not-activated message naming the reg-app name and the assembly name is posted and the
        ' result is False.
        Dim ret As Boolean = True

        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            Dim ta As Transaction = Nothing
            Dim dLock As DocumentLock = Nothing
            Dim SumImports As Integer = 0
            Try
                Dim pRefDWGfile As String
                ' The document lock is held for the whole run, across all the transactions started
                ' below, and is released only in the Finally block.
                dLock = AcadDoc.LockDocument

                ta = AcadDoc.Database.TransactionManager.StartTransaction

                Dim db As Database = AcadDoc.Database
                Dim ms As BlockTableRecord = modAcad.getModelSpace(ta, db, OpenMode.ForWrite)
                ' --------------------  MAIN LOOP: Check each OBJECT for IMPORT as XREF  ---------------------------------------------'

                'vorsichtshalber: bereits vorhandene "LOCKED"-Layer ggf. Zwischenspeichern und am ENDE wieder auf "LOCKED"
                Dim lts As LayerTable = ta.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
                ' Entities on a locked layer cannot be opened for write, and the loop below opens
                ' every model-space entity ForWrite and later retargets clones to other layers, so
                ' all locked layers are unlocked first and their names kept for relocking. Layers
                ' created during the import are not in this list and stay unlocked.
                Dim strLayerListIsNowLocked As New Specialized.StringCollection
                For Each oId As ObjectId In lts
                    Dim lay As LayerTableRecord = ta.GetObject(oId, OpenMode.ForWrite)
                    If lay.IsLocked Then
                        lay.IsLocked = False
                        strLayerListIsNowLocked.Add(lay.Name)
                    End If
                Next
                '-----------
                ' The ids are taken first: ms is closed by the commits below and the clones are appended to it.
                For Each objectIdItem As ObjectId In ms.Cast(Of ObjectId).ToArray()
                    Dim oItem As Entity = ta.GetObject(objectIdItem, OpenMode.ForWrite)

                    If TypeOf oItem Is BlockReference Then
                        Dim oBlkRef As BlockReference = DirectCast(oItem, BlockReference)

                        If Not oBlkRef.BlockTableRecord.IsNull Then
                            Dim Block As BlockTableRecord = ta.GetObject(oBlkRef.BlockTableRecord, OpenMode.ForRead)
                            ' Only references with a non-empty path are handled; any other block
                            ' reference is opened and then skipped.
                            If Block.IsFromExternalReference AndAlso Block.PathName.Length > 0 Then
                                ' found XREF-file
                                pRefDWGfile = Block.PathName
                                ' Committing here makes the layer unlocks and any earlier imports
                                ' permanent, so a failure while loading this reference cannot roll
                                ' them back.
                                ta.Commit()
                                ta.Dispose()
                                ta = AcadDoc.Database.TransactionManager.StartTransaction 'DANGEROUS

                                ' A stored path that does not exist as given, or that starts with
                                ' a dot, is treated as relative to the drawing's own folder; for
                                ' example "..\base.dwg" for a drawing in folder D becomes D
                                ' combined with "..\base.dwg".
                                If Not IO.File.Exists(pRefDWGfile) OrElse pRefDWGfile.StartsWith(".") Then
                                    'relativer PFAD
                                    pRefDWGfile = IO.Path.Combine(IO.Path.GetDirectoryName(AcadDoc.Name), pRefDWGfile)
                                End If

                                ' The block reference is reopened because the object read earlier
                                ' belonged to the transaction just disposed.
                                oBlkRef = ta.GetObject(objectIdItem, OpenMode.ForRead)

                                TORTERIOAcConn.AcSendMessage("Importiere von : " & pRefDWGfile, True, False, True)
                                ' The reference's BlockTransform is passed both as the matrix for
                                ' the clones and through the reference itself, which LoadFromFile
                                ' also reads for its spatial filter.
                                SumImports += LoadFromFile(ta, AcadDoc, pRefDWGfile, pImportLay, pImportLayDest, oBlkRef.BlockTransform, oBlkRef)

                                ta.Commit()
                                ta.Dispose()

                                ta = AcadDoc.Database.TransactionManager.StartTransaction

                                ' Collects twice, waiting for finalizers each time, so objects
                                ' left over from the side database closed in LoadFromFile are
                                ' finalized before the next reference is read.
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End If
                        End If
                    End If
                Next
                'vorsichtshalber: bereits vorhandene "LOCKED"-Layer wieder auf "LOCKED"
                lts = ta.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
                ' Relocking matches by name against the list saved before the loop, so a layer
                ' that was locked at the start is locked again, even if the import replaced it.
                For Each oId As ObjectId In lts
                    Dim lay As LayerTableRecord = ta.GetObject(oId, OpenMode.ForWrite)
                    If strLayerListIsNowLocked.Contains(lay.Name) Then
                        lay.IsLocked = True
                    End If
                Next

                ' This last commit stores the relocks; SumImports is the sum of the counts
                ' returned for every reference processed.
                ta.Commit()

                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcConn.AcSendMessage("Elemente importiert: " & SumImports.ToString, True, False, True)
                Else
                    TORTERIOAcConn.AcSendMessage("Elemente imported: " & SumImports.ToString, True, False, True)
                End If
                ret = True
            Catch ex As Exception
                MessageAdd2("Fehler bei Import aus XRef (" & ex.Message & ")", ex, MsgTypes.Err_Standard, False, Nothing)
                ret = False
            Finally
                ' Disposing a transaction that was not committed discards its changes, so after an
                ' exception only the work since the last commit is lost.
                If Not (ta Is Nothing) Then ta.Dispose()
                If Not (dLock Is Nothing) Then dLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, MsgTypes.Err_Standard, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, MsgTypes.Err_Standard, False, Nothing)
            End If
            ret = False
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Imports from one reference into the caller's transaction and does not commit. Returns the
    ''' number of selected objects less those that failed, or 0 if anything outside the per-object
    ''' loop fails.
    ''' </summary>
    Private Function LoadFromFile(ByVal ta As Transaction, ByVal doc As Document, ByVal filename As String,
                         ByVal Layers As String, LayersDest As String, XRefmat As Matrix3d, xrefBlockRef As BlockReference) As Integer
        ' The count starts at zero, drops by one for each object that fails in the per-object loop
        ' and gets the number of selected objects added at the end; for example 10 selected with 2
        ' failures gives 8.
        Dim iSumImports As Integer = 0

        Dim db2import As Database = Nothing
        Dim tr2import As Transaction = Nothing
        Try
            ' Wrapping both lists in semicolons makes their split arrays line up by index, with
            ' empty first and last entries: "A;B" becomes ";A;B;", splitting into "", "A", "B",
            ' "".
            Layers = ";" & Layers & ";"
            LayersDest = ";" & LayersDest & ";"
            '########################################################
            'SPATIAL Filter auswerten
            Dim bXRefClipped As Boolean = False
            ' Stays Nothing unless the reference carries an enabled spatial filter, and a Nothing
            ' boundary turns the clip check below off.
            Dim tXRefClipBounds As Point2dCollection = Nothing

            If Not xrefBlockRef.ExtensionDictionary.IsNull Then
                ' The last argument forces the open even when the reference sits on a locked
                ' layer.
                Dim oExtensionDict As DBDictionary = ta.GetObject(xrefBlockRef.ExtensionDictionary, OpenMode.ForRead, False, True)
                For Each de As DBDictionaryEntry In oExtensionDict
                    If de.ToString.Contains("ACAD_FILTER") Then
                        Dim oFilterDict As DBDictionary = de.Value.GetObject(OpenMode.ForRead)
                        For Each de2 As DBDictionaryEntry In oFilterDict
                            If de2.ToString.Contains("SPATIAL") Then
                                Dim filter As Filters.SpatialFilter = de2.Value.GetObject(OpenMode.ForRead)
                                bXRefClipped = filter.Definition.Enabled
                                If bXRefClipped Then
                                    tXRefClipBounds = filter.Definition.GetPoints
                                    ' Two points are opposite corners of a rectangle; for example
                                    ' (0,0) and (10,5) give the corners (0,0), (10,0), (10,5),
                                    ' (0,5) in that order, so the polygon is traced around its
                                    ' edge and not across it.
                                    If tXRefClipBounds.Count = 2 Then
                                        Dim bounds(3) As Point3d
                                        Dim p0 As Point2d = tXRefClipBounds(0)
                                        Dim p1 As Point2d = tXRefClipBounds(1)
                                        bounds(0) = New Point3d(p0.X, p0.Y, 0.0)
                                        bounds(2) = New Point3d(p1.X, p1.Y, 0.0)
                                        bounds(1) = New Point3d(bounds(2).X, bounds(0).Y, 0.0)
                                        bounds(3) = New Point3d(bounds(0).X, bounds(2).Y, 0.0)

                                        ' Each corner goes from clip space to world coordinates,
                                        ' then back through the block transform stored with the
                                        ' filter, then forward through the reference's current
                                        ' transform, so the boundary lies in the same frame as the
                                        ' clones after their TransformBy below.
                                        bounds(0) = bounds(0).TransformBy(filter.ClipSpaceToWorldCoordinateSystemTransform)
                                        bounds(0) = bounds(0).TransformBy(filter.OriginalInverseBlockTransform)
                                        bounds(0) = bounds(0).TransformBy(xrefBlockRef.BlockTransform)
                                        bounds(1) = bounds(1).TransformBy(filter.ClipSpaceToWorldCoordinateSystemTransform)
                                        bounds(1) = bounds(1).TransformBy(filter.OriginalInverseBlockTransform)
                                        bounds(1) = bounds(1).TransformBy(xrefBlockRef.BlockTransform)
                                        bounds(2) = bounds(2).TransformBy(filter.ClipSpaceToWorldCoordinateSystemTransform)
                                        bounds(2) = bounds(2).TransformBy(filter.OriginalInverseBlockTransform)
                                        bounds(2) = bounds(2).TransformBy(xrefBlockRef.BlockTransform)
                                        bounds(3) = bounds(3).TransformBy(filter.ClipSpaceToWorldCoordinateSystemTransform)
                                        bounds(3) = bounds(3).TransformBy(filter.OriginalInverseBlockTransform)
                                        bounds(3) = bounds(3).TransformBy(xrefBlockRef.BlockTransform)

                                        tXRefClipBounds = New Point2dCollection(New Point2d() {
                                                                                New Point2d(bounds(0).X, bounds(0).Y),
                                                                                New Point2d(bounds(1).X, bounds(1).Y),
                                                                                New Point2d(bounds(2).X, bounds(2).Y),
                                                                                New Point2d(bounds(3).X, bounds(3).Y)})
                                    Else
                                        ' A polygonal clip's points take the same three steps.
                                        CBoxToolsCAD.ClipPointsToDrawing(tXRefClipBounds, filter, xrefBlockRef)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' --------------------  MAIN LOOP: Check each OBJECT 

            Dim db As Database = doc.Database
            Dim ms As BlockTableRecord = modAcad.getModelSpace(ta, db, OpenMode.ForWrite)
            ' The side database is built without a default drawing and is not tied to a document;
            ' FileShare.ReadWrite lets the file be read while another process has it open, and the
            ' password is empty.
            db2import = New Database(False, True)
            db2import.ReadDwgFile(filename, IO.FileShare.ReadWrite, False, "")

            tr2import = db2import.TransactionManager.StartTransaction
            Dim ms2 As BlockTableRecord = modAcad.getModelSpace(tr2import, db2import, OpenMode.ForRead)

            ' Maps each source layer pattern to its destination by position: with ";A;B*;" and
            ' ";X;", "A" maps to "X" and "B*" to "" (index 2 exists in the destination array and
            ' is empty), so "B*" objects are imported but keep their own layer. An empty
            ' destination setting maps every pattern to "". A source pattern repeated where a
            ' destination index exists makes Add throw, which ends in the outer Catch with a
            ' result of 0.
            Dim sdStoLay As New Specialized.StringDictionary
            Dim arrLayersDest() As String = LayersDest.Split(";")
            Dim arrLayers() As String = Layers.Split(";")
            For aa As Integer = 0 To arrLayers.Length - 1
                If arrLayers(aa) <> String.Empty Then
                    If arrLayersDest.Length > aa Then
                        sdStoLay.Add(arrLayers(aa), arrLayersDest(aa))
                    Else
                        'nothing - no new layer for those refimp layers without matching destination layer
                        If Not sdStoLay.ContainsKey(arrLayers(aa)) Then
                            sdStoLay.Add(arrLayers(aa), "")
                        End If
                    End If
                End If
            Next

            Dim oArrToImport As New ObjectIdCollection
            For Each objectIdItem As ObjectId In ms2
                If objectIdItem.IsValid AndAlso Not objectIdItem.IsErased AndAlso Not objectIdItem.IsEffectivelyErased Then
                    Dim oItem As Entity = tr2import.GetObject(objectIdItem, OpenMode.ForRead)

                    Dim bInLayerList As Boolean = False
                    For Each strLay As String In sdStoLay.Keys
                        ' Patterns are matched with VB Like on lowercased text on both sides, so
                        ' wildcards such as * and ? apply and case does not matter; the first
                        ' matching key wins.
                        If oItem.Layer.ToLower Like strLay.ToLower Then
                            bInLayerList = True
                            Exit For
                        End If
                    Next

                    If bInLayerList Then
                        Dim LayItem As LayerTableRecord = tr2import.GetObject(oItem.LayerId, OpenMode.ForRead)
                        ' The source layer's name, color index, line weight and plottable flag are
                        ' passed so that a layer of the same name is set up in the current drawing
                        ' before the clone.
                        modAcad.createLayer(ta, db, LayItem.Name, LayItem.Color.ColorIndex, -1,
                                            CInt(LayItem.LineWeight), "", LayItem.IsPlottable, True, 0S)
                        oArrToImport.Add(oItem.ObjectId)
                    End If
                End If
            Next

            Dim idMap As New IdMapping
            ' Clones the selected entities into the current model space; with
            ' DuplicateRecordCloning.Replace, records such as layers that already exist by name
            ' are replaced by the incoming ones, and idMap records which clone belongs to each
            ' source id.
            db2import.WblockCloneObjects(oArrToImport,
                                    ms.ObjectId,
                                    idMap,
                                    DuplicateRecordCloning.Replace,
                                    False)

            ' LayersDest has just been wrapped in semicolons, so it is never empty here and this
            ' loop runs on every import.
            If LayersDest <> String.Empty Then
                For Each objectIdItem As ObjectId In oArrToImport
                    ' A failure on one object drops only that object's clone, uncounted, and the loop goes on.
                    Dim oItem As Entity = Nothing
                    Try
                        ' The clone is found through idMap; forceOpenOnLockedLayer is True so it
                        ' can be written whatever its layer's lock state.
                        oItem = ta.GetObject(idMap.Lookup(objectIdItem).Value, OpenMode.ForWrite, False, True)

                        ' The hatch is swapped for the first outline returned for it, which takes
                        ' the hatch's layer, and the hatch itself is erased; only that first
                        ' object is used.
                        If TypeOf oItem Is Hatch AndAlso pReplaceHatch2Poly Then
                            Dim oHatch As Hatch = DirectCast(oItem, Hatch)
                            Dim Hatches As DBObjectCollection = TORTERIOAcHatch.getHatchOutlines(ta, oHatch, 0.01)
                            ms.AppendEntity(Hatches(0))
                            ta.AddNewlyCreatedDBObject(Hatches(0), True)
                            Hatches(0).LayerId = oItem.LayerId
                            oItem.Erase()
                            oItem = Hatches(0)
                        End If

                        ' The clones still carry the coordinates from the referenced file; the
                        ' reference's block transform moves, scales and rotates them to where the
                        ' reference shows them.
                        oItem.TransformBy(XRefmat)

                        Dim strLayerDestination As String = ""
                        For Each strLay As String In sdStoLay.Keys
                            ' The clone's layer has the source layer's name, because that layer
                            ' was cloned with it, so the same pattern lookup as the selection
                            ' finds its destination.
                            If oItem.Layer.ToLower Like strLay.ToLower Then
                                strLayerDestination = sdStoLay.Item(strLay)
                                Exit For
                            End If
                        Next

                        ' An empty destination leaves the object on the layer it arrived with.
                        If strLayerDestination <> String.Empty Then
                            CBoxToolsCAD.createLayer(ta, db, strLayerDestination, False)
                            oItem.Layer = strLayerDestination
                        End If

                        ' GeometricExtents throws for entities without extents. That throw lands
                        ' in the per-object catch, so such an entity is dropped.
                        If Not tXRefClipBounds Is Nothing AndAlso Not CheckClip(oItem, tXRefClipBounds) Then
                            'pick not in XRef-clipping boundaries then do not import!!!
                            oItem.Erase()
                        End If
                    Catch ex As Exception
                        ' Erasing the partly processed clone here keeps a failed object out of the
                        ' drawing as well as out of the count.
                        If oItem IsNot Nothing Then oItem.Erase()
                        iSumImports -= 1
                    End Try
                Next
            End If

            ' Counts every selected object that did not fail, including those erased by the clip check.
            iSumImports += oArrToImport.Count
        Catch ex As Exception
            ' Any failure outside the per-object loop, such as a file that cannot be read, reports
            ' and returns 0, although clones already made stay in the caller's transaction until
            ' it is committed or discarded.
            MessageAdd2("Error", ex, MsgTypes.Err_Important2, False, Nothing)
            iSumImports = 0
        Finally
            ' Cleanup runs on success and failure alike; errors while disposing the side
            ' transaction or closing the input file are swallowed so the side database is still
            ' disposed.
            If Not (tr2import Is Nothing) Then
                Try
                    tr2import.Dispose()
                Catch ex As Exception
                End Try
                tr2import = Nothing
            End If

            If Not (db2import Is Nothing) Then
                Try
                    db2import.CloseInput(True)
                Catch ex As Exception
                End Try
                db2import.Dispose()
                db2import = Nothing
            End If
        End Try

        Return iSumImports
    End Function

#Region "function-spezific"
    ''' <summary>
    ''' Returns True when the entity counts as inside the clip boundary, and also when the boundary
    ''' is Nothing.
    ''' </summary>
    Private Shared Function CheckClip(ByVal ent As Entity, ByVal XClipBounds As Point2dCollection) As Boolean
        Dim Inside As Boolean = False

        ' A block reference is judged by its insertion point only, so a block whose insertion
        ' point lies inside is kept even if its geometry crosses the boundary.
        If TypeOf ent Is BlockReference Then  'so kommen wir aus der XRef heraus
            Dim bRef As BlockReference = DirectCast(ent, BlockReference)
            If XClipBounds Is Nothing OrElse mmath.PointInArea(bRef.Position, XClipBounds) Then
                Inside = True
            End If
        Else
            ' Other entities must have both extent corners inside; for a boundary (0,0)-(10,5) an
            ' object spanning (2,1) to (12,3) fails, because its max point falls outside.
            Dim ext As Extents3d = ent.GeometricExtents
            If ext <> Nothing AndAlso
               (XClipBounds Is Nothing OrElse (mmath.PointInArea(ext.MinPoint, XClipBounds) AndAlso mmath.PointInArea(ext.MaxPoint, XClipBounds))) Then
                Inside = True
            End If
        End If

        Return Inside
    End Function
#End Region

#End Region

#Region "Function-SPECIFIC Config-Properties"
    ''' <summary>
    ''' Default source layer filter; entries are separated by ';' and may use Like wildcards.
    ''' </summary>
    Private pImportLay As String = "B_HB_RA_NGFL_G;B_HB_RA_EINF_B"
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Layername to import from"),
    System.ComponentModel.Description("Layername within the XRef to get the objects from (multiple layers separated with ';')" & vbCrLf &
                                      "Layername(n) der zu importierende Objekte aus dem XRef (Mehrfachangaben durch ';' getrennt)"),
    System.ComponentModel.Category("Funktion-Details")>
    Public Property ImportLay As String
        Get
            Return pImportLay
        End Get
        Set(value As String)
            pImportLay = value
        End Set
    End Property

    ''' <summary>
    ''' Empty by default, which keeps every imported object on its source layer.
    ''' </summary>
    Private pImportLayDest As String = ""
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Layername destination"),
    System.ComponentModel.Description("Layername in the current drawing to save the objects to (multiple layers separated with ';' should be the same number of layer-names as in the import-from layer names)." & vbCrLf &
                                      "Ziellayer auf welchem die importierten Objekte abgelegt werden (Mehrfachangaben durch ';' getrennt, sollten in diesem Fall die gleiche Anzahl von Layern sein wie die Quelllayer-Angabe)"),
    System.ComponentModel.Category("Funktion-Details")>
    Public Property ImportLayDest As String
        Get
            Return pImportLayDest
        End Get
        Set(value As String)
            ' ';' is taken out of the disallowed set so it can still separate names; a value with
            ' any other disallowed character is refused with a message box and the previous value
            ' is kept.
            If value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES.Replace(";", "")) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Layername enthält nicht zulässige Zeichen (nicht zulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layer-Name contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pImportLayDest = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True by default, so imported hatches are replaced by their first outline unless this is
    ''' switched off.
    ''' </summary>
    Private pReplaceHatch2Poly As Boolean = True
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Replace Hatches with Polys"),
    System.ComponentModel.Description("Imported Hatches are Replaced by polys" & vbCrLf &
                                      "Sollen Schraffuren durch Polys ersetzt werden"),
    System.ComponentModel.Category("Funktion-Details")>
    Public Property ReplaceHatch2Poly As Boolean
        Get
            Return pReplaceHatch2Poly
        End Get
        Set(value As Boolean)
            pReplaceHatch2Poly = value
        End Set
    End Property
#End Region

End Class
