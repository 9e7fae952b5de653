' Synchronizes block references in the host drawing's model space with blocks read from each
' attached external reference file. executeFunction unlocks all locked layers and walks model
' space for xref references. For each one it turns any enabled spatial clip into a point list and
' calls SyncFromFile with the reference's transform. SyncFromFile opens the xref file as a side
' database and uses GetOldBlk to pair xref blocks with host target blocks by position or ID
' attribute, moving and updating the paired ones. Unpaired xref blocks become newly inserted
' target blocks, and stale host target blocks are erased. pSyncedBlks collects kept block ids
' across every xref of one run, while XData markers under eedAppname live only within one file
' pass.
Imports TORTERIO.CBox.CBoxToolsCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports TORTERIO.TORTERIOTools.mmath
Imports System.ComponentModel
Imports Autodesk.AutoCAD.Internal

''' <summary>
''' The setting fields are serialized with the object; pSyncedBlks is excluded and is rebuilt at the
''' start of each executeFunction run.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_XRefBlkSync
    Inherits CBoxBase

    ''' <summary>
    ''' SyncFromFile wraps this list in semicolons so each layer can be tested as ";name;", which
    ''' matches whole names only.
    ''' </summary>
    Private pXRefLayer As String = "B_HB_RA_NGFL_G;B_HB_RA_EINF_B"
    ''' <summary>
    ''' Compared with VB Like against the lowercased xref block name, so * and ? act as wildcards;
    ''' an empty value matches no named block, so nothing is synchronized.
    ''' </summary>
    Private pXRefBlockName As String = ""
    ''' <summary>
    ''' Paired by position with pXRefLayer for layer conversion, and also used as the layer filter
    ''' when host target blocks are selected.
    ''' </summary>
    Private pImportLayDest As String = ""
    ''' <summary>
    ''' Selection uses this value without its extension, while BlockRefInsert gets the full value,
    ''' so a file path and a plain block name both work for matching.
    ''' </summary>
    Private pImportBlkDest As String = ""
    ''' <summary>
    ''' Applied as a uniform X/Y/Z scale both to moved host blocks and to newly inserted ones.
    ''' </summary>
    Private pImportBlkScaleDest As Double = 1.0
    ''' <summary>
    ''' Entries such as "NR|PROID;TXT|BEZ" copy xref attribute NR into target attribute PROID;
    ''' entries without "|" are skipped.
    ''' </summary>
    Private pAttributeMatrix As String = ""
    ''' <summary>
    ''' Read from the xref block for the ID pass of GetOldBlk; an empty value there disables ID
    ''' matching for that block.
    ''' </summary>
    Private pXRefIDAtt As String = ""
    Private pImportIDAtt As String = ""
    ''' <summary>
    ''' Starts at 0, and CmpPoint uses a strict less-than, so no position can match until a positive
    ''' tolerance is set; matching then relies on the ID pass alone.
    ''' </summary>
    Private pTolerance As Double
    ''' <summary>
    ''' Registered in the host RegAppTable by SyncFromFile before any XData with this name is
    ''' written.
    ''' </summary>
    Private eedAppname As String = "ISHTEMPKENN"
    ' Target blocks matched or inserted in this run, over all xrefs; the erase step spares them.
    <NonSerialized()> Private pSyncedBlks As ObjectIdCollection

    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            AcScriptItemName = "XRef Block Sync"
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            AcScriptItemDescription = "Synchronisiert Blöcke in der Zeichnung mit Blöcken in XRef"
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group label is chosen by the current language code.
            AcScriptItemGroupName = CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADXREF(LanguageCodeAsInt)
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property


    ''' <summary>
    ''' Each property only reads or writes its backing field; the attributes expose it in a property
    ''' grid under one category.
    ''' </summary>
    <DisplayName("XRef-Layer")>
    <Description("zu importierende Layer(';' getrennt)")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property XRefLayer() As String
        Get
            XRefLayer = pXRefLayer
        End Get
        Set(ByVal value As String)
            pXRefLayer = value
        End Set
    End Property

    <DisplayName("XRef-Blockname")>
    <Description("Name des zu synchronisierenden Blocks")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property XRefBlockName() As String
        Get
            XRefBlockName = pXRefBlockName
        End Get
        Set(ByVal value As String)
            pXRefBlockName = value
        End Set
    End Property

    <DisplayName("Ziel-Layer")>
    <Description("Ziellayer(';' getrennt)")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property ImportLayDest() As String
        Get
            ImportLayDest = pImportLayDest
        End Get
        Set(ByVal value As String)
            pImportLayDest = value
        End Set
    End Property

    <DisplayName("Ziel-Blockname")>
    <Description("Ziel Blockname(';' getrennt)")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property ImportBlkDest() As String
        Get
            ImportBlkDest = pImportBlkDest
        End Get
        Set(ByVal value As String)
            pImportBlkDest = value
        End Set
    End Property

    <DisplayName("Ziel-Blockskalierung")>
    <Description("Welche Skalierung soll der neue Block bekommen")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property ImportBlkScaleDest() As Double
        Get
            ImportBlkScaleDest = pImportBlkScaleDest
        End Get
        Set(ByVal value As Double)
            pImportBlkScaleDest = value
        End Set
    End Property

    <DisplayName("Toleranz")>
    <Description("Toleranz")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property Tolerance() As Double
        Get
            Tolerance = pTolerance
        End Get
        Set(ByVal value As Double)
            pTolerance = value
        End Set
    End Property

    <DisplayName("Attributsmatrix")>
    <Description("Altes Attribut|Neues Attribut;...")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property AttributeMatrix() As String
        Get
            AttributeMatrix = pAttributeMatrix
        End Get
        Set(ByVal value As String)
            pAttributeMatrix = value
        End Set
    End Property

    <DisplayName("ID-Attribut-Xref")>
    <Description("ID Attribut im XRef")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property XRefIDAtt() As String
        Get
            XRefIDAtt = pXRefIDAtt
        End Get
        Set(ByVal value As String)
            pXRefIDAtt = value
        End Set
    End Property

    <DisplayName("ID-Attribut-Imported")>
    <Description("ID Attribut in der Zeichnung")>
    <Category("Funktion-Details")>
    <Browsable(True)>
    Property ImportIDAtt() As String
        Get
            ImportIDAtt = pImportIDAtt
        End Get
        Set(ByVal value As String)
            pImportIDAtt = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing inside the Try can throw, so True is returned for any Path.
    ''' </summary>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns True after all xrefs are processed and layers are relocked, or False after logging
    ''' an exception. Each xref is committed in its own transaction, so work for earlier xrefs stays
    ''' when a later one fails.
    ''' </summary>
    Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim StdTa As Transaction = Nothing
        Dim StdDcLock As DocumentLock = Nothing
        Try
            ' Reset per run so blocks kept for one xref are not erased while a later xref of the
            ' same drawing is processed.
            pSyncedBlks = New ObjectIdCollection
            ' The lock is held for the whole run and released on both the success and the error
            ' path.
            StdDcLock = AcadDoc.LockDocument()
            StdTa = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim StdMs As BlockTableRecord = getModelSpace(StdTa, AcadDoc.Database, OpenMode.ForWrite)
            Dim oLayTa As LayerTable = StdTa.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
            Dim oLayLockCol As New Specialized.StringCollection
            ' Locked layers are unlocked so their entities can be moved, changed or erased. Only
            ' their names are recorded, so just these layers are relocked at the end.
            For Each llayid As ObjectId In oLayTa
                Dim laydef As LayerTableRecord = StdTa.GetObject(llayid, OpenMode.ForWrite)
                If laydef.IsLocked Then
                    laydef.IsLocked = False
                    oLayLockCol.Add(laydef.Name)
                End If
            Next
            ' The ids are taken first: StdMs is closed by the commits below and blocks are added and erased.
            For Each ObjId In StdMs.Cast(Of ObjectId).ToArray()
                If ObjId.IsErased Then Continue For
                Dim oEnti As Entity = StdTa.GetObject(ObjId, OpenMode.ForWrite)
                If TypeOf oEnti Is BlockReference Then
                    Dim blkref As BlockReference = oEnti
                    ' References with no block record are skipped, as are ordinary blocks and
                    ' xrefs without a stored path.
                    If Not blkref.BlockTableRecord.IsNull Then
                        Dim blktableRec As BlockTableRecord = StdTa.GetObject(blkref.BlockTableRecord, OpenMode.ForRead)
                        If blktableRec.IsFromExternalReference AndAlso blktableRec.PathName.Length > 0 Then
                            '*** grenzen vom blockref feststellen
                            Dim UseClipBounds As Boolean = False
                            Dim ClipBounds As Point2dCollection = Nothing
                            ' The clip is found by walking the extension dictionary: an entry
                            ' whose text contains ACAD_FILTER holds a dictionary with a SPATIAL
                            ' entry, the spatial filter.
                            If Not blkref.ExtensionDictionary.IsNull Then
                                ' The last argument opens the dictionary even when the reference
                                ' lies on a locked layer.
                                Dim edic As DBDictionary = StdTa.GetObject(blkref.ExtensionDictionary, OpenMode.ForRead, False, True)
                                For Each ditem In edic
                                    If ditem.ToString.Contains("ACAD_FILTER") Then
                                        Dim Ddic As DBDictionary = ditem.Value.GetObject(OpenMode.ForRead)
                                        For Each dditem In Ddic
                                            If dditem.ToString.Contains("SPATIAL") Then
                                                Dim clipbnd As Filters.SpatialFilter = dditem.Value.GetObject(OpenMode.ForRead)
                                                ' A disabled filter leaves ClipBounds as Nothing, so
                                                ' the whole xref is synchronized as if unclipped.
                                                UseClipBounds = clipbnd.Definition.Enabled
                                                If UseClipBounds Then
                                                    ClipBounds = clipbnd.Definition.GetPoints
                                                    ' A rectangular clip is stored as two opposite
                                                    ' corners and expanded to four, e.g. (0,0) and
                                                    ' (10,5) become (0,0), (10,0), (10,5), (0,5), so
                                                    ' PointInArea always gets a polygon.
                                                    If ClipBounds.Count = 2 Then
                                                        Dim p1 As Point2d = ClipBounds(0)
                                                        Dim p2 As Point2d = ClipBounds(1)
                                                        ClipBounds = New Point2dCollection()
                                                        ClipBounds.Add(p1)
                                                        ClipBounds.Add(New Point2d(p2.X, p1.Y))
                                                        ClipBounds.Add(p2)
                                                        ClipBounds.Add(New Point2d(p1.X, p2.Y))
                                                    End If
                                                    ClipPointsToDrawing(ClipBounds, clipbnd, blkref)
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                            ' Ends the transaction that unlocked the layers and read the clip, so
                            ' SyncFromFile works in a new transaction.
                            StdTa.Commit()
                            StdTa = AcadDoc.Database.TransactionManager.StartTransaction()
                            ' The commit closed the reference and its block, so both are opened again.
                            blkref = StdTa.GetObject(ObjId, OpenMode.ForRead)
                            blktableRec = StdTa.GetObject(blkref.BlockTableRecord, OpenMode.ForRead)
                            Dim xrefFN As String = blktableRec.PathName
                            ' A stored path that is missing as given, or starts with ".", is
                            ' resolved against the host drawing's folder, e.g. ".\a.dwg" beside
                            ' D:\p\host.dwg becomes D:\p\.\a.dwg; Path.Combine keeps an absolute
                            ' stored path unchanged.
                            If Not System.IO.File.Exists(xrefFN) OrElse xrefFN.StartsWith(".") Then _
                            xrefFN = IO.Path.Combine(IO.Path.GetDirectoryName(AcadDoc.Name), xrefFN)
                            ' An xref whose file is still not found is skipped with no message.
                            If System.IO.File.Exists(xrefFN) Then SyncFromFile(StdTa, AcadDoc, xrefFN, pXRefLayer, pImportLayDest, blkref.BlockTransform, ClipBounds)
                            ' Commits this xref's changes before the next one starts, so a later
                            ' failure cannot roll them back.
                            StdTa.Commit()
                            StdTa = AcadDoc.Database.TransactionManager.StartTransaction()
                            ' An xref database of a failed SyncFromFile is only dropped, not
                            ' disposed. Collecting twice with a finalizer wait lets it be
                            ' finalized before the next xref file is read.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If
                    End If
                End If
            Next
            ' The layer table is fetched again because the earlier one belonged to a transaction
            ' that has since been committed.
            oLayTa = StdTa.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
            For Each llayid As ObjectId In oLayTa
                Dim laydef As LayerTableRecord = StdTa.GetObject(llayid, OpenMode.ForWrite)
                If oLayLockCol.Contains(laydef.Name) Then
                    laydef.IsLocked = True
                End If
            Next
            StdTa.Commit()
            If StdDcLock IsNot Nothing Then StdDcLock.Dispose()
            Return True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error while sync blocks / Fehler beim syncronisieren von Blöcken", ex, TORTERIOMessaging.MsgTypes.AllErrorTypes)
            ' Disposing the open transaction without Commit discards only the changes made since
            ' the last commit.
            StdTa.Dispose()
            If StdDcLock IsNot Nothing Then StdDcLock.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the eedAppname XData of every entity selected with the pImportLayDest filter with
    ''' only the application name, dropping any "FOUND" string. It is called before matching and
    ''' after conversion in SyncFromFile, so markers never carry over from one xref file to the
    ''' next.
    ''' </summary>
    Private Sub CleanFoundMarkers(ByVal tas As Transaction, ByVal doc As Document)
        Dim selSs As SelectionSet = getSelectionSet(doc.Editor, pImportLayDest, True, False, "")
        If selSs IsNot Nothing AndAlso selSs.GetObjectIds.Length > 0 Then
            Dim dbocol As DBObjectCollection = SelectionSet_to_DBObjectCollection(selSs, tas, OpenMode.ForWrite)
            For Each ent As Entity In dbocol
                ent.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, eedAppname))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Errors are logged and swallowed here, so executeFunction always goes on with the next xref.
    ''' XRefmat places xref blocks in host coordinates, and ClipBounds, when not Nothing, limits
    ''' which xref blocks are acted on.
    ''' </summary>
    Private Sub SyncFromFile(ByVal oldta As Transaction, ByVal olddoc As Document, ByVal filename As String, ByVal Layers As String, ByVal LayersDest As String, ByVal XRefmat As Matrix3d, ByVal ClipBounds As Point2dCollection)
        Try
            ' With "A;B" this gives ";A;B;", so a test for ";b;" on lowercased text matches layer
            ' B but not a layer named "BB".
            Layers = ";" & Layers & ";"
            LayersDest = ";" & LayersDest & ";"
            Dim oldms As BlockTableRecord = getModelSpace(oldta, olddoc.Database, OpenMode.ForRead)
            ' A side database without default objects or a document, filled from the file below
            ' and never saved.
            Dim xrefdb As New Database(False, True)
            ' ReadWrite sharing lets the file be read even while it is open elsewhere.
            xrefdb.ReadDwgFile(filename, IO.FileShare.ReadWrite, False, "")
            Dim xreftas As Transaction = xrefdb.TransactionManager.StartTransaction()
            Dim xrefms As BlockTableRecord = getModelSpace(xreftas, xrefdb, OpenMode.ForRead)
            'Layer in der anderen Zeichnung prüfen
            Dim laymatrix As New Specialized.StringDictionary
            ' Both lists start with an empty item from the leading ";", so indexes stay aligned.
            ' For example, "L1;L2" with "T1" maps L1 to T1 and L2 to "", and an empty target
            ' leaves that layer unchanged later. StringDictionary keys ignore case, so a layer
            ' listed twice throws and the whole file is abandoned through the outer Catch.
            Dim LayersDestArray() As String = LayersDest.Split(";")
            Dim LayersNameArray() As String = Layers.Split(";")
            For i As Integer = 0 To LayersNameArray.Length - 1
                If LayersNameArray(i) <> String.Empty Then
                    If LayersDestArray.Length > i Then
                        laymatrix.Add(LayersNameArray(i), LayersDestArray(i))
                    Else
                        laymatrix.Add(LayersNameArray(i), "")  'Wenn Zielname durch mehrere XRef-Layer erreicht wird, so wird dem ersten XRef-Layer der Zielname gegeben. Bei den weiteren ind der Matrix eine Leerstring
                    End If
                End If
            Next
            ' Each xref layer is created in the host, copying color, lineweight and plot flag when
            ' the xref defines it, or using color 7 otherwise.
            For Each lay As String In Layers.Split(";") 'die XRef-Layer
                If lay <> String.Empty Then
                    Dim layerdef As LayerTableRecord = getLayerDef(xreftas, xrefdb, lay, OpenMode.ForRead)
                    If layerdef IsNot Nothing Then
                        createLayer(oldta, olddoc.Database, lay, layerdef.Color.ColorIndex, -1, CInt(layerdef.LineWeight), "", layerdef.IsPlottable, True, 0)
                    Else
                        createLayer(oldta, olddoc.Database, lay, 7, -1, 0, "", True, True, 0)
                    End If
                End If
            Next
            ' The application must be registered before any XData under its name can be stored on
            ' host entities.
            Dim regApps As RegAppTable = oldta.GetObject(olddoc.Database.RegAppTableId, OpenMode.ForWrite, False)
            If Not regApps.Has(eedAppname) Then
                Dim regApp As New RegAppTableRecord()
                regApp.Name = eedAppname
                regApps.Add(regApp)
                oldta.TransactionManager.AddNewlyCreatedDBObject(regApp, True)
            End If

            ' Clears markers from an earlier file so only blocks marked in this pass count as
            ' found.
            CleanFoundMarkers(oldta, olddoc)
            Dim IDObjectColl As New ObjectIdCollection

            Dim attrtranssplit() As String = pAttributeMatrix.Split(";")
            ' Unlocking in the side database lets the xref block references below be opened for
            ' write and transformed; the file on disk is not changed.
            Dim xreflayertab As LayerTable = xreftas.GetObject(xrefdb.LayerTableId, OpenMode.ForWrite)
            For Each ilayId As ObjectId In xreflayertab
                Dim ilaytabrec As LayerTableRecord = xreftas.GetObject(ilayId, OpenMode.ForWrite)
                ilaytabrec.IsLocked = False
            Next

            ' This scan stops everything else for a file with no block reference on a listed
            ' layer, including the erase step, so host blocks then stay untouched.
            Dim hasLayer As Boolean = False
            For Each xObjId In xrefms
                Dim oEnti As Entity = xreftas.GetObject(xObjId, OpenMode.ForWrite)
                If TypeOf oEnti Is BlockReference Then
                    If Layers.ToLower.Contains(";" & oEnti.Layer.ToLower & ";") Then
                        hasLayer = True
                        Exit For
                    End If
                End If
            Next

            If hasLayer Then
                'Leider geht hier nur auf Layer sicher zu gehen und auch alle Blöcke rauslöschen
                For Each xObjId In xrefms
                    Dim oEnti As Entity = xreftas.GetObject(xObjId, OpenMode.ForWrite)
                    If TypeOf oEnti Is BlockReference Then
                        If Layers.ToLower.Contains(";" & oEnti.Layer.ToLower & ";") Then
                            Dim blkfound As BlockReference = Nothing

                            Dim xrefblk As BlockReference = oEnti
                            If xrefblk.Name.ToLower Like Me.pXRefBlockName.ToLower Then
                                ' Moves the xref block in the side database into host coordinates,
                                ' so position matching, clip testing and the later clone all use
                                ' host positions.
                                xrefblk.TransformBy(XRefmat)
                                'Check ob die Funktion nur in einem Bereich ausgeführt werden soll
                                Dim RunHere As Boolean = False
                                If ClipBounds Is Nothing OrElse PointInArea(xrefblk.Position, ClipBounds) Then RunHere = True

                                ' Matching runs even outside the clip, so a host block paired with
                                ' an out-of-clip xref block can be protected from erasing.
                                blkfound = Me.GetOldBlk(olddoc, oldta, xrefblk, xreftas)

                                'Block in alter Zeichnung suchen
                                If RunHere Then
                                    If Not blkfound Is Nothing Then
                                        'Block verschieben
                                        Dim movevec As New Vector3d(xrefblk.Position.X - blkfound.Position.X, xrefblk.Position.Y - blkfound.Position.Y, 0)
                                        blkfound.TransformBy(Matrix3d.Displacement(movevec))
                                        blkfound.Rotation = xrefblk.Rotation
                                        blkfound.ScaleFactors = New Scale3d(Me.pImportBlkScaleDest, Me.pImportBlkScaleDest, Me.pImportBlkScaleDest)

                                        'Ident. setzen 
                                        blkfound.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, eedAppname), New TypedValue(DxfCode.ExtendedDataAsciiString, "FOUND"))
                                        pSyncedBlks.Add(blkfound.ObjectId)

                                        'Attribute syncronisieren
                                        For i As Integer = 0 To attrtranssplit.Length - 1
                                            ' Only the first two parts are used, so "A|B|C" maps A
                                            ' to B; empty entries, such as from a trailing ";",
                                            ' have no "|" and are skipped.
                                            If attrtranssplit(i).Contains("|") Then
                                                Dim OldAttName As String = attrtranssplit(i).Split("|")(0)
                                                Dim NewAttName As String = attrtranssplit(i).Split("|")(1)
                                                Dim oldattref As AttributeReference = BlockRefGetAttRef(oldta, blkfound.AttributeCollection, NewAttName, OpenMode.ForWrite)
                                                Dim xrefattref As AttributeReference = BlockRefGetAttRef(xreftas, xrefblk.AttributeCollection, OldAttName, OpenMode.ForWrite)
                                                ' Copying happens only when both the xref attribute
                                                ' and the target attribute exist on their blocks.
                                                If oldattref IsNot Nothing AndAlso xrefattref IsNot Nothing Then
                                                    oldattref.TextString = xrefattref.TextString
                                                    oldattref.Rotation = xrefattref.Rotation
                                                End If
                                            End If
                                        Next
                                    Else
                                        'Zu löschende Blöcke sammeln
                                        IDObjectColl.Add(oEnti.ObjectId)
                                        oEnti.Close()
                                    End If
                                ElseIf blkfound IsNot Nothing Then
                                    ' A target block outside the clip is kept as it is.
                                    pSyncedBlks.Add(blkfound.ObjectId)
                                End If
                            End If
                        End If
                    End If
                Next

                Dim clone As New Autodesk.AutoCAD.DatabaseServices.IdMapping
                ' Copies the gathered references, with their block definitions, into host model
                ' space. Replace overwrites same-named definitions in the host, and the IdMapping
                ' gives each source id its clone id.
                xrefdb.WblockCloneObjects(IDObjectColl, oldms.ObjectId, clone, DuplicateRecordCloning.Replace, False)

                ' Erase step: a host target block is erased when it has no eedAppname XData and is
                ' not in pSyncedBlks. Markers were cleared at the start of this pass, so blocks
                ' kept for earlier xrefs survive only through pSyncedBlks.
                Dim oldselSs As SelectionSet = getSelectionSet_ByBlockNames(olddoc.Editor, System.IO.Path.GetFileNameWithoutExtension(pImportBlkDest), Me.pImportLayDest, True, False, "")
                Dim oldDbObjColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(oldselSs, oldta, OpenMode.ForWrite)
                If oldDbObjColl IsNot Nothing AndAlso oldDbObjColl.Count > 0 Then
                    For Each ent As Entity In oldDbObjColl
                        Dim xdata As ResultBuffer = ent.GetXDataForApplication(eedAppname)
                        If (xdata Is Nothing OrElse xdata.AsArray.Length = 0) AndAlso Not pSyncedBlks.Contains(ent.ObjectId) Then
                            ent.Erase()
                        End If
                    Next
                End If

                ' Each clone is replaced by a newly inserted target block. A failure is logged for
                ' that block only, and the loop continues with the next one.
                For Each oBl In IDObjectColl
                    Try
                        'zuerst den Block laden
                        Dim clonedblkref As BlockReference = CType(oldta.GetObject(clone.Lookup(oBl).Value, OpenMode.ForWrite), BlockReference)
                        'Layer-Konvertierung
                        Dim layDest As String = ""
                        ' The first key whose pattern matches the lowercased layer wins; its
                        ' target layer is created if needed.
                        For Each layconvkey As String In laymatrix.Keys
                            If clonedblkref.Layer.ToLower Like layconvkey.ToLower Then
                                layDest = laymatrix(layconvkey)
                                Exit For
                            End If
                        Next
                        If layDest <> String.Empty Then
                            createLayer(oldta, olddoc.Database, layDest, 7, -1, 0, "", True, True, 0)
                            clonedblkref.Layer = layDest
                        End If

                        ' The new block takes the clone's position and final layer with the
                        ' configured scale; its rotation is copied from the clone just below.
                        Dim newblkID As ObjectId = BlockRefInsert(oldta, olddoc, Nothing, pImportBlkDest, clonedblkref.Position, clonedblkref.LayerId, New Scale3d(Me.pImportBlkScaleDest, Me.pImportBlkScaleDest, Me.pImportBlkScaleDest), 0, True, TORTERIOMessaging.MsgTypes.AllErrorTypes)
                        pSyncedBlks.Add(newblkID)
                        'Setzen Winkel
                        Dim newblk As BlockReference = CType(oldta.GetObject(newblkID, OpenMode.ForWrite), BlockReference)
                        newblk.Rotation = clonedblkref.Rotation
                        'Löschen von den Attributen aus dem gerade einzufügenden Block
                        For Each AttID As ObjectId In newblk.AttributeCollection
                            Dim attref As AttributeReference = CType(oldta.GetObject(AttID, OpenMode.ForWrite), AttributeReference)
                            attref.TextString = ""
                        Next

                        'Attribute syncronisieren
                        For i As Integer = 0 To attrtranssplit.Length - 1
                            If attrtranssplit(i).Contains("|") Then
                                Dim OldAttName As String = attrtranssplit(i).Split("|")(0)
                                Dim NewAttName As String = attrtranssplit(i).Split("|")(1)
                                Dim newattref As AttributeReference = BlockRefGetAttRef(oldta, newblk.AttributeCollection, NewAttName, OpenMode.ForWrite)
                                ' The clone still has the xref's attribute names, so the xref-side
                                ' name is looked up on it.
                                Dim oldattref As AttributeReference = BlockRefGetAttRef(oldta, clonedblkref.AttributeCollection, OldAttName, OpenMode.ForWrite)
                                If oldattref IsNot Nothing AndAlso newattref IsNot Nothing Then
                                    newattref.TextString = oldattref.TextString
                                    newattref.Rotation = oldattref.Rotation
                                End If
                            End If
                        Next

                        ' Only the cloned reference is erased; any block definition cloned with it
                        ' stays in the host drawing.
                        clonedblkref.Erase()
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error converting old to new block / Fehler beim umwandeln vom alten auf den neuen Block", ex, TORTERIOMessaging.MsgTypes.AllErrorTypes)
                    End Try
                Next

                'Dann die FOUND-Markierungen löschen
                CleanFoundMarkers(oldta, olddoc)
            End If
            ' Both are disposed here only on the normal path.
            xreftas.Dispose()
            xrefdb.Dispose()
            xrefdb = Nothing

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during sync of XRef(" & filename & ") / Fehler beim Syncronisieren von XRef(" & filename & ")", ex, TORTERIOMessaging.MsgTypes.AllErrorTypes)
        End Try

    End Sub

    ''' <summary>
    ''' Host target blocks are matched by position within tolerance first, then by equal, non-empty ID
    ''' attribute values. The first hit wins, and Nothing is returned on no match or on error.
    ''' </summary>
    Private Function GetOldBlk(ByVal olddoc As Document, ByVal oldTa As Transaction, ByVal xRefBlk As BlockReference, ByVal xRefTa As Transaction) As BlockReference
        Try
            'Prüfe erst alle auf Position. Wenn nichts gefunden wird, dann auf Attribute (PROID) prüfen
            Dim selSs As SelectionSet = getSelectionSet_ByBlockNames(olddoc.Editor, System.IO.Path.GetFileNameWithoutExtension(pImportBlkDest), Me.pImportLayDest, True, False, "")
            Dim dbObjColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(selSs, oldTa, OpenMode.ForWrite)
            GetOldBlk = Nothing
            If dbObjColl IsNot Nothing AndAlso dbObjColl.Count > 0 Then
                For Each iblkref As BlockReference In dbObjColl
                    ' Every candidate is tried by position before any ID is compared, so a nearby
                    ' block wins over one with an equal ID elsewhere.
                    If Me.CmpPoint(iblkref.Position, xRefBlk.Position) Then
                        GetOldBlk = iblkref
                        Exit For
                    End If
                Next
                'Wenn Blk noch nicht gefunden wurde, dann über ID versuchen
                If GetOldBlk Is Nothing Then
                    For Each iblkref As BlockReference In dbObjColl
                        ' Nothing excludes a host block already paired with another xref block, so
                        ' it can be chosen and moved again.
                        If BlockRefGetAttValue(xRefTa, xRefBlk.AttributeCollection, pXRefIDAtt) <> "" AndAlso BlockRefGetAttValue(oldTa, iblkref.AttributeCollection, pImportIDAtt) = BlockRefGetAttValue(xRefTa, xRefBlk.AttributeCollection, pXRefIDAtt) Then
                            GetOldBlk = iblkref
                            Exit For
                        End If
                    Next
                End If
            Else
                GetOldBlk = Nothing
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error while searching for old block / Fehler beim suchen des alten Blocks", ex, TORTERIOMessaging.MsgTypes.AllErrorTypes)
            GetOldBlk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when the GetDist2d result is strictly below pTolerance; with a tolerance of 1 a
    ''' distance of exactly 1 does not match.
    ''' </summary>
    Private Function CmpPoint(ByVal p1 As Point3d, ByVal p2 As Point3d) As Boolean
        CmpPoint = GetDist2d(p1, p2) < Me.pTolerance
    End Function
    Private Function CmpID(ByVal xrefblk As BlockReference, ByVal xrefTa As Transaction, ByVal oldblk As BlockReference, ByVal oldta As Transaction) As Boolean
        Dim xrefblkrefid As String = BlockRefGetAttValue(xrefTa, xrefblk.AttributeCollection, pXRefIDAtt)
        Dim projblkrefid As String = BlockRefGetAttValue(xrefTa, xrefblk.AttributeCollection, pImportIDAtt)
        CmpID = xrefblkrefid = projblkrefid
    End Function
End Class
