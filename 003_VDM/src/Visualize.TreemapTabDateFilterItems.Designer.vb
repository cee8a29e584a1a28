Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart5()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Visualize))
        Dim GalleryItemGroup19 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItem33 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem34 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem35 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem36 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem37 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem38 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem39 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem40 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem41 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem42 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem43 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem44 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem45 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem46 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem47 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem48 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem49 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem50 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem51 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem52 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem53 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem54 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem55 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem56 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem57 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItemGroup20 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItemGroup21 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItemGroup22 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItem58 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim SkinPaddingEdges1 As DevExpress.Skins.SkinPaddingEdges = New DevExpress.Skins.SkinPaddingEdges()
        Dim GalleryItemGroup23 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItem59 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem60 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem61 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem62 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem63 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem64 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem65 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem66 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem67 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem68 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem69 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem70 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem71 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem72 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem73 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem74 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem75 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem76 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem77 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem78 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem79 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem80 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem81 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem82 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItem83 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim GalleryItemGroup24 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItemGroup25 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItemGroup26 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
        Dim GalleryItem84 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
        Dim SkinPaddingEdges2 As DevExpress.Skins.SkinPaddingEdges = New DevExpress.Skins.SkinPaddingEdges()
        '
        'SetFloatingObjectBottomRightAlignmentItem1
        '
        Me.SetFloatingObjectBottomRightAlignmentItem1.Id = 356
        Me.SetFloatingObjectBottomRightAlignmentItem1.Name = "SetFloatingObjectBottomRightAlignmentItem1"
        '
        'FloatingObjectBringForwardSubItem1
        '
        Me.FloatingObjectBringForwardSubItem1.Enabled = False
        Me.FloatingObjectBringForwardSubItem1.Id = 357
        Me.FloatingObjectBringForwardSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectBringForwardItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectBringToFrontItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectBringInFrontOfTextItem1)})
        Me.FloatingObjectBringForwardSubItem1.Name = "FloatingObjectBringForwardSubItem1"
        '
        'FloatingObjectBringForwardItem1
        '
        Me.FloatingObjectBringForwardItem1.Enabled = False
        Me.FloatingObjectBringForwardItem1.Id = 358
        Me.FloatingObjectBringForwardItem1.Name = "FloatingObjectBringForwardItem1"
        '
        'FloatingObjectBringToFrontItem1
        '
        Me.FloatingObjectBringToFrontItem1.Enabled = False
        Me.FloatingObjectBringToFrontItem1.Id = 359
        Me.FloatingObjectBringToFrontItem1.Name = "FloatingObjectBringToFrontItem1"
        '
        'FloatingObjectBringInFrontOfTextItem1
        '
        Me.FloatingObjectBringInFrontOfTextItem1.Enabled = False
        Me.FloatingObjectBringInFrontOfTextItem1.Id = 360
        Me.FloatingObjectBringInFrontOfTextItem1.Name = "FloatingObjectBringInFrontOfTextItem1"
        '
        'FloatingObjectSendBackwardSubItem1
        '
        Me.FloatingObjectSendBackwardSubItem1.Enabled = False
        Me.FloatingObjectSendBackwardSubItem1.Id = 361
        Me.FloatingObjectSendBackwardSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectSendBackwardItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectSendToBackItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.FloatingObjectSendBehindTextItem1)})
        Me.FloatingObjectSendBackwardSubItem1.Name = "FloatingObjectSendBackwardSubItem1"
        '
        'FloatingObjectSendBackwardItem1
        '
        Me.FloatingObjectSendBackwardItem1.Enabled = False
        Me.FloatingObjectSendBackwardItem1.Id = 362
        Me.FloatingObjectSendBackwardItem1.Name = "FloatingObjectSendBackwardItem1"
        '
        'FloatingObjectSendToBackItem1
        '
        Me.FloatingObjectSendToBackItem1.Enabled = False
        Me.FloatingObjectSendToBackItem1.Id = 363
        Me.FloatingObjectSendToBackItem1.Name = "FloatingObjectSendToBackItem1"
        '
        'FloatingObjectSendBehindTextItem1
        '
        Me.FloatingObjectSendBehindTextItem1.Enabled = False
        Me.FloatingObjectSendBehindTextItem1.Id = 364
        Me.FloatingObjectSendBehindTextItem1.Name = "FloatingObjectSendBehindTextItem1"
        '
        'btnSave
        '
        Me.btnSave.Caption = "Save"
        Me.btnSave.Id = 379
        Me.btnSave.ImageOptions.SvgImage = CType(resources.GetObject("btnSave.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.btnSave.Name = "btnSave"
        '
        'InsertTreemapBarItem1
        '
        Me.InsertTreemapBarItem1.Id = 406
        Me.InsertTreemapBarItem1.Name = "InsertTreemapBarItem1"
        '
        'TreemapSliceAndDiceLayoutAlgorithmBarItem1
        '
        Me.TreemapSliceAndDiceLayoutAlgorithmBarItem1.Id = 414
        Me.TreemapSliceAndDiceLayoutAlgorithmBarItem1.Name = "TreemapSliceAndDiceLayoutAlgorithmBarItem1"
        '
        'TreemapSquarifiedLayoutAlgorithmBarItem1
        '
        Me.TreemapSquarifiedLayoutAlgorithmBarItem1.Id = 415
        Me.TreemapSquarifiedLayoutAlgorithmBarItem1.Name = "TreemapSquarifiedLayoutAlgorithmBarItem1"
        '
        'TreemapStripedLayoutAlgorithmBarItem1
        '
        Me.TreemapStripedLayoutAlgorithmBarItem1.Id = 416
        Me.TreemapStripedLayoutAlgorithmBarItem1.Name = "TreemapStripedLayoutAlgorithmBarItem1"
        '
        'TreemapLayoutDirectionBarItem1
        '
        Me.TreemapLayoutDirectionBarItem1.Id = 417
        Me.TreemapLayoutDirectionBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapBottomLeftToTopRightLayoutDirectionBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapBottomRightToTopLeftLayoutDirectionBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTopLeftToBottomRightLayoutDirectionBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTopRightToBottomLeftLayoutDirectionBarItem1)})
        Me.TreemapLayoutDirectionBarItem1.Name = "TreemapLayoutDirectionBarItem1"
        Me.TreemapLayoutDirectionBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'TreemapBottomLeftToTopRightLayoutDirectionBarItem1
        '
        Me.TreemapBottomLeftToTopRightLayoutDirectionBarItem1.Id = 418
        Me.TreemapBottomLeftToTopRightLayoutDirectionBarItem1.Name = "TreemapBottomLeftToTopRightLayoutDirectionBarItem1"
        '
        'TreemapBottomRightToTopLeftLayoutDirectionBarItem1
        '
        Me.TreemapBottomRightToTopLeftLayoutDirectionBarItem1.Id = 419
        Me.TreemapBottomRightToTopLeftLayoutDirectionBarItem1.Name = "TreemapBottomRightToTopLeftLayoutDirectionBarItem1"
        '
        'TreemapTopLeftToBottomRightLayoutDirectionBarItem1
        '
        Me.TreemapTopLeftToBottomRightLayoutDirectionBarItem1.Id = 420
        Me.TreemapTopLeftToBottomRightLayoutDirectionBarItem1.Name = "TreemapTopLeftToBottomRightLayoutDirectionBarItem1"
        '
        'TreemapTopRightToBottomLeftLayoutDirectionBarItem1
        '
        Me.TreemapTopRightToBottomLeftLayoutDirectionBarItem1.Id = 421
        Me.TreemapTopRightToBottomLeftLayoutDirectionBarItem1.Name = "TreemapTopRightToBottomLeftLayoutDirectionBarItem1"
        '
        'TreemapTileLabelsBarItem1
        '
        Me.TreemapTileLabelsBarItem1.Id = 422
        Me.TreemapTileLabelsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileLabelsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileLabelsArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileLabelsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileLabelsArgumentAndValueBarItem1)})
        Me.TreemapTileLabelsBarItem1.Name = "TreemapTileLabelsBarItem1"
        Me.TreemapTileLabelsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'TreemapTileLabelsNoneBarItem1
        '
        Me.TreemapTileLabelsNoneBarItem1.Id = 423
        Me.TreemapTileLabelsNoneBarItem1.Name = "TreemapTileLabelsNoneBarItem1"
        '
        'TreemapTileLabelsArgumentBarItem1
        '
        Me.TreemapTileLabelsArgumentBarItem1.Id = 424
        Me.TreemapTileLabelsArgumentBarItem1.Name = "TreemapTileLabelsArgumentBarItem1"
        '
        'TreemapTileLabelsValueBarItem1
        '
        Me.TreemapTileLabelsValueBarItem1.Id = 425
        Me.TreemapTileLabelsValueBarItem1.Name = "TreemapTileLabelsValueBarItem1"
        '
        'TreemapTileLabelsArgumentAndValueBarItem1
        '
        Me.TreemapTileLabelsArgumentAndValueBarItem1.Id = 426
        Me.TreemapTileLabelsArgumentAndValueBarItem1.Name = "TreemapTileLabelsArgumentAndValueBarItem1"
        '
        'TreemapTileTooltipsBarItem1
        '
        Me.TreemapTileTooltipsBarItem1.Id = 427
        Me.TreemapTileTooltipsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileTooltipsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileTooltipsArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileTooltipsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapTileTooltipsArgumentAndValueBarItem1)})
        Me.TreemapTileTooltipsBarItem1.Name = "TreemapTileTooltipsBarItem1"
        Me.TreemapTileTooltipsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'TreemapTileTooltipsNoneBarItem1
        '
        Me.TreemapTileTooltipsNoneBarItem1.Id = 428
        Me.TreemapTileTooltipsNoneBarItem1.Name = "TreemapTileTooltipsNoneBarItem1"
        '
        'TreemapTileTooltipsArgumentBarItem1
        '
        Me.TreemapTileTooltipsArgumentBarItem1.Id = 429
        Me.TreemapTileTooltipsArgumentBarItem1.Name = "TreemapTileTooltipsArgumentBarItem1"
        '
        'TreemapTileTooltipsValueBarItem1
        '
        Me.TreemapTileTooltipsValueBarItem1.Id = 430
        Me.TreemapTileTooltipsValueBarItem1.Name = "TreemapTileTooltipsValueBarItem1"
        '
        'TreemapTileTooltipsArgumentAndValueBarItem1
        '
        Me.TreemapTileTooltipsArgumentAndValueBarItem1.Id = 431
        Me.TreemapTileTooltipsArgumentAndValueBarItem1.Name = "TreemapTileTooltipsArgumentAndValueBarItem1"
        '
        'TreemapGroupLabelsBarItem1
        '
        Me.TreemapGroupLabelsBarItem1.Id = 432
        Me.TreemapGroupLabelsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupLabelsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupLabelsArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupLabelsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupLabelsArgumentAndValueBarItem1)})
        Me.TreemapGroupLabelsBarItem1.Name = "TreemapGroupLabelsBarItem1"
        Me.TreemapGroupLabelsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'TreemapGroupLabelsNoneBarItem1
        '
        Me.TreemapGroupLabelsNoneBarItem1.Id = 433
        Me.TreemapGroupLabelsNoneBarItem1.Name = "TreemapGroupLabelsNoneBarItem1"
        '
        'TreemapGroupLabelsArgumentBarItem1
        '
        Me.TreemapGroupLabelsArgumentBarItem1.Id = 434
        Me.TreemapGroupLabelsArgumentBarItem1.Name = "TreemapGroupLabelsArgumentBarItem1"
        '
        'TreemapGroupLabelsValueBarItem1
        '
        Me.TreemapGroupLabelsValueBarItem1.Id = 435
        Me.TreemapGroupLabelsValueBarItem1.Name = "TreemapGroupLabelsValueBarItem1"
        '
        'TreemapGroupLabelsArgumentAndValueBarItem1
        '
        Me.TreemapGroupLabelsArgumentAndValueBarItem1.Id = 436
        Me.TreemapGroupLabelsArgumentAndValueBarItem1.Name = "TreemapGroupLabelsArgumentAndValueBarItem1"
        '
        'TreemapGroupTooltipsBarItem1
        '
        Me.TreemapGroupTooltipsBarItem1.Id = 437
        Me.TreemapGroupTooltipsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupTooltipsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupTooltipsArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupTooltipsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.TreemapGroupTooltipsArgumentAndValueBarItem1)})
        Me.TreemapGroupTooltipsBarItem1.Name = "TreemapGroupTooltipsBarItem1"
        Me.TreemapGroupTooltipsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'TreemapGroupTooltipsNoneBarItem1
        '
        Me.TreemapGroupTooltipsNoneBarItem1.Id = 438
        Me.TreemapGroupTooltipsNoneBarItem1.Name = "TreemapGroupTooltipsNoneBarItem1"
        '
        'TreemapGroupTooltipsArgumentBarItem1
        '
        Me.TreemapGroupTooltipsArgumentBarItem1.Id = 439
        Me.TreemapGroupTooltipsArgumentBarItem1.Name = "TreemapGroupTooltipsArgumentBarItem1"
        '
        'TreemapGroupTooltipsValueBarItem1
        '
        Me.TreemapGroupTooltipsValueBarItem1.Id = 440
        Me.TreemapGroupTooltipsValueBarItem1.Name = "TreemapGroupTooltipsValueBarItem1"
        '
        'TreemapGroupTooltipsArgumentAndValueBarItem1
        '
        Me.TreemapGroupTooltipsArgumentAndValueBarItem1.Id = 441
        Me.TreemapGroupTooltipsArgumentAndValueBarItem1.Name = "TreemapGroupTooltipsArgumentAndValueBarItem1"
        '
        'PivotInitialStateBarItem1
        '
        Me.PivotInitialStateBarItem1.Id = 488
        Me.PivotInitialStateBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotAutoExpandColumnBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotAutoExpandRowBarItem1)})
        Me.PivotInitialStateBarItem1.Name = "PivotInitialStateBarItem1"
        Me.PivotInitialStateBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'PivotAutoExpandColumnBarItem1
        '
        Me.PivotAutoExpandColumnBarItem1.Id = 489
        Me.PivotAutoExpandColumnBarItem1.Name = "PivotAutoExpandColumnBarItem1"
        '
        'PivotAutoExpandRowBarItem1
        '
        Me.PivotAutoExpandRowBarItem1.Id = 490
        Me.PivotAutoExpandRowBarItem1.Name = "PivotAutoExpandRowBarItem1"
        '
        'PieLabelPositionBarItem1
        '
        Me.PieLabelPositionBarItem1.Id = 513
        Me.PieLabelPositionBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelPositionOutsideBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelPositionInsideBarItem1)})
        Me.PieLabelPositionBarItem1.Name = "PieLabelPositionBarItem1"
        Me.PieLabelPositionBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.Caption
        '
        'PieLabelPositionOutsideBarItem1
        '
        Me.PieLabelPositionOutsideBarItem1.Id = 514
        Me.PieLabelPositionOutsideBarItem1.Name = "PieLabelPositionOutsideBarItem1"
        '
        'PieLabelPositionInsideBarItem1
        '
        Me.PieLabelPositionInsideBarItem1.Id = 515
        Me.PieLabelPositionInsideBarItem1.Name = "PieLabelPositionInsideBarItem1"
        '
        'FilterElementEnableSearchBarItem1
        '
        Me.FilterElementEnableSearchBarItem1.Id = 519
        Me.FilterElementEnableSearchBarItem1.Name = "FilterElementEnableSearchBarItem1"
        '
        'InsertTabContainerBarItem1
        '
        Me.InsertTabContainerBarItem1.Id = 543
        Me.InsertTabContainerBarItem1.Name = "InsertTabContainerBarItem1"
        '
        'DeleteTabContainerBarItem1
        '
        Me.DeleteTabContainerBarItem1.Id = 565
        Me.DeleteTabContainerBarItem1.Name = "DeleteTabContainerBarItem1"
        '
        'DeleteTabPageBarItem1
        '
        Me.DeleteTabPageBarItem1.Id = 566
        Me.DeleteTabPageBarItem1.Name = "DeleteTabPageBarItem1"
        '
        'DashboardSkinsBarItem2
        '
        Me.DashboardSkinsBarItem2.Gallery.AllowHoverImages = True
        Me.DashboardSkinsBarItem2.Gallery.ColumnCount = 4
        Me.DashboardSkinsBarItem2.Gallery.FixedHoverImageSize = False
        GalleryItemGroup19.Caption = "Standard Skins"
        GalleryItem33.Caption = "Basic"
        GalleryItem33.Hint = "Basic"
        GalleryItem33.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage26"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem33.Tag = "Basic"
        GalleryItem33.Value = "Basic"
        GalleryItem34.Caption = "The Bezier"
        GalleryItem34.Hint = "The Bezier"
        GalleryItem34.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage27"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem34.Tag = "The Bezier"
        GalleryItem34.Value = "The Bezier"
        GalleryItem35.Caption = "WXI"
        GalleryItem35.Hint = "WXI"
        GalleryItem35.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage28"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem35.Tag = "WXI"
        GalleryItem35.Value = "WXI"
        GalleryItem36.Caption = "WXI Compact"
        GalleryItem36.Hint = "WXI Compact"
        GalleryItem36.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage29"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem36.Tag = "WXI"
        GalleryItem36.Value = "WXI Compact"
        GalleryItem37.Caption = "Office 2019 Colorful"
        GalleryItem37.Hint = "Office 2019 Colorful"
        GalleryItem37.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage30"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem37.Tag = "Office 2019 Colorful"
        GalleryItem37.Value = "Office 2019 Colorful"
        GalleryItem38.Caption = "Office 2019 Black"
        GalleryItem38.Hint = "Office 2019 Black"
        GalleryItem38.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage31"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem38.Tag = "Office 2019 Black"
        GalleryItem38.Value = "Office 2019 Black"
        GalleryItem39.Caption = "Office 2019 White"
        GalleryItem39.Checked = True
        GalleryItem39.Hint = "Office 2019 White"
        GalleryItem39.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage32"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem39.Tag = "Office 2019 White"
        GalleryItem39.Value = "Office 2019 White"
        GalleryItem40.Caption = "Office 2019 Dark"
        GalleryItem40.Hint = "Office 2019 Dark"
        GalleryItem40.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage33"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem40.Tag = "Office 2019 Dark Gray"
        GalleryItem40.Value = "Office 2019 Dark"
        GalleryItem41.Caption = "High Contrast"
        GalleryItem41.Hint = "High Contrast"
        GalleryItem41.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage34"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem41.Tag = "High Contrast"
        GalleryItem41.Value = "High Contrast"
        GalleryItem42.Caption = "DevExpress Style"
        GalleryItem42.Hint = "DevExpress Style"
        GalleryItem42.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage35"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem42.Tag = "DevExpress Style"
        GalleryItem42.Value = "DevExpress Style"
        GalleryItem43.Caption = "DevExpress Dark Style"
        GalleryItem43.Hint = "DevExpress Dark Style"
        GalleryItem43.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage36"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem43.Tag = "DevExpress Dark Style"
        GalleryItem43.Value = "DevExpress Dark Style"
        GalleryItem44.Caption = "Office 2016 Colorful"
        GalleryItem44.Hint = "Office 2016 Colorful"
        GalleryItem44.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage37"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem44.Tag = "Office 2016 Colorful"
        GalleryItem44.Value = "Office 2016 Colorful"
        GalleryItem45.Caption = "Office 2016 Dark"
        GalleryItem45.Hint = "Office 2016 Dark"
        GalleryItem45.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage38"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem45.Tag = "Office 2016 Dark"
        GalleryItem45.Value = "Office 2016 Dark"
        GalleryItem46.Caption = "Office 2016 Black"
        GalleryItem46.Hint = "Office 2016 Black"
        GalleryItem46.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage39"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem46.Tag = "Office 2016 Black"
        GalleryItem46.Value = "Office 2016 Black"
        GalleryItem47.Caption = "Office 2013 White"
        GalleryItem47.Hint = "Office 2013 White"
        GalleryItem47.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage40"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem47.Tag = "Office 2013"
        GalleryItem47.Value = "Office 2013 White"
        GalleryItem48.Caption = "Office 2013 Dark Gray"
        GalleryItem48.Hint = "Office 2013 Dark Gray"
        GalleryItem48.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage41"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem48.Tag = "Office 2013 Dark Gray"
        GalleryItem48.Value = "Office 2013 Dark Gray"
        GalleryItem49.Caption = "Office 2013 Light Gray"
        GalleryItem49.Hint = "Office 2013 Light Gray"
        GalleryItem49.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage42"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem49.Tag = "Office 2013 Light Gray"
        GalleryItem49.Value = "Office 2013 Light Gray"
        GalleryItem50.Caption = "Office 2010 Blue"
        GalleryItem50.Hint = "Office 2010 Blue"
        GalleryItem50.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage43"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem50.Tag = "Office 2010 Blue"
        GalleryItem50.Value = "Office 2010 Blue"
        GalleryItem51.Caption = "Office 2010 Black"
        GalleryItem51.Hint = "Office 2010 Black"
        GalleryItem51.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage44"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem51.Tag = "Office 2010 Black"
        GalleryItem51.Value = "Office 2010 Black"
        GalleryItem52.Caption = "Office 2010 Silver"
        GalleryItem52.Hint = "Office 2010 Silver"
        GalleryItem52.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage45"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem52.Tag = "Office 2010 Silver"
        GalleryItem52.Value = "Office 2010 Silver"
        GalleryItem53.Caption = "Visual Studio 2013 Blue"
        GalleryItem53.Hint = "Visual Studio 2013 Blue"
        GalleryItem53.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage46"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem53.Tag = "Visual Studio 2013 Blue"
        GalleryItem53.Value = "Visual Studio 2013 Blue"
        GalleryItem54.Caption = "Visual Studio 2013 Dark"
        GalleryItem54.Hint = "Visual Studio 2013 Dark"
        GalleryItem54.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage47"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem54.Tag = "Visual Studio 2013 Dark"
        GalleryItem54.Value = "Visual Studio 2013 Dark"
        GalleryItem55.Caption = "Visual Studio 2013 Light"
        GalleryItem55.Hint = "Visual Studio 2013 Light"
        GalleryItem55.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage48"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem55.Tag = "Visual Studio 2013 Light"
        GalleryItem55.Value = "Visual Studio 2013 Light"
        GalleryItem56.Caption = "Seven Classic"
        GalleryItem56.Hint = "Seven Classic"
        GalleryItem56.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage49"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem56.Tag = "Seven Classic"
        GalleryItem56.Value = "Seven Classic"
        GalleryItem57.Caption = "Visual Studio 2010"
        GalleryItem57.Hint = "Visual Studio 2010"
        GalleryItem57.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage50"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem57.Tag = "VS2010"
        GalleryItem57.Value = "Visual Studio 2010"
        GalleryItemGroup19.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem33, GalleryItem34, GalleryItem35, GalleryItem36, GalleryItem37, GalleryItem38, GalleryItem39, GalleryItem40, GalleryItem41, GalleryItem42, GalleryItem43, GalleryItem44, GalleryItem45, GalleryItem46, GalleryItem47, GalleryItem48, GalleryItem49, GalleryItem50, GalleryItem51, GalleryItem52, GalleryItem53, GalleryItem54, GalleryItem55, GalleryItem56, GalleryItem57})
        GalleryItemGroup20.Caption = "Bonus Skins"
        GalleryItemGroup20.Visible = False
        GalleryItemGroup21.Caption = "Theme Skins"
        GalleryItemGroup21.Visible = False
        GalleryItemGroup22.Caption = "Custom Skins"
        GalleryItem58.Caption = "DevExpress Design"
        GalleryItem58.Hint = "DevExpress Design"
        GalleryItem58.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage51"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem58.Tag = "DevExpress Design"
        GalleryItem58.Value = "DevExpress Design"
        GalleryItemGroup22.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem58})
        Me.DashboardSkinsBarItem2.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {GalleryItemGroup19, GalleryItemGroup20, GalleryItemGroup21, GalleryItemGroup22})
        Me.DashboardSkinsBarItem2.Gallery.ImageSize = New System.Drawing.Size(16, 16)
        Me.DashboardSkinsBarItem2.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        Me.DashboardSkinsBarItem2.Gallery.ItemImageLayout = DevExpress.Utils.Drawing.ImageLayoutMode.Default
        Me.DashboardSkinsBarItem2.Gallery.ItemImageLocation = DevExpress.Utils.Locations.Left
        SkinPaddingEdges1.Left = 8
        SkinPaddingEdges1.Right = 8
        Me.DashboardSkinsBarItem2.Gallery.ItemImagePadding = SkinPaddingEdges1
        Me.DashboardSkinsBarItem2.Gallery.ScaleImages = DevExpress.Utils.DefaultBoolean.[False]
        Me.DashboardSkinsBarItem2.Id = 569
        Me.DashboardSkinsBarItem2.ImageOptions.SvgImage = CType(resources.GetObject("DashboardSkinsBarItem2.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.DashboardSkinsBarItem2.Name = "DashboardSkinsBarItem2"
        Me.DashboardSkinsBarItem2.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'DashboardSkinDropDownButtonItem1
        '
        Me.DashboardSkinDropDownButtonItem1.Id = 570
        Me.DashboardSkinDropDownButtonItem1.Name = "DashboardSkinDropDownButtonItem1"
        '
        'DashboardSkinPaletteRibbonGalleryBarItem1
        '
        Me.DashboardSkinPaletteRibbonGalleryBarItem1.Id = 571
        Me.DashboardSkinPaletteRibbonGalleryBarItem1.Name = "DashboardSkinPaletteRibbonGalleryBarItem1"
        '
        'ShowGroupCaptionBarItem1
        '
        Me.ShowGroupCaptionBarItem1.Id = 599
        Me.ShowGroupCaptionBarItem1.Name = "ShowGroupCaptionBarItem1"
        '
        'EditGroupNamesBarItem1
        '
        Me.EditGroupNamesBarItem1.Id = 600
        Me.EditGroupNamesBarItem1.Name = "EditGroupNamesBarItem1"
        '
        'TabPageMasterFilterBarItem1
        '
        Me.TabPageMasterFilterBarItem1.Id = 601
        Me.TabPageMasterFilterBarItem1.Name = "TabPageMasterFilterBarItem1"
        '
        'TabPageIgnoreMasterFilterBarItem1
        '
        Me.TabPageIgnoreMasterFilterBarItem1.Id = 602
        Me.TabPageIgnoreMasterFilterBarItem1.Name = "TabPageIgnoreMasterFilterBarItem1"
        '
        'ShowTabPageCaptionBarItem1
        '
        Me.ShowTabPageCaptionBarItem1.Id = 603
        Me.ShowTabPageCaptionBarItem1.Name = "ShowTabPageCaptionBarItem1"
        '
        'EditTabPageNamesBarItem1
        '
        Me.EditTabPageNamesBarItem1.Id = 604
        Me.EditTabPageNamesBarItem1.Name = "EditTabPageNamesBarItem1"
        '
        'DisplayItemAsTabPageBarItem1
        '
        Me.DisplayItemAsTabPageBarItem1.Id = 605
        Me.DisplayItemAsTabPageBarItem1.Name = "DisplayItemAsTabPageBarItem1"
        '
        'ReorderTabsBarItem1
        '
        Me.ReorderTabsBarItem1.Id = 606
        Me.ReorderTabsBarItem1.Name = "ReorderTabsBarItem1"
        '
        'DashboardSkinsBarItem3
        '
        Me.DashboardSkinsBarItem3.Gallery.AllowHoverImages = True
        Me.DashboardSkinsBarItem3.Gallery.ColumnCount = 4
        Me.DashboardSkinsBarItem3.Gallery.FixedHoverImageSize = False
        GalleryItemGroup23.Caption = "Standard Skins"
        GalleryItem59.Caption = "Basic"
        GalleryItem59.Hint = "Basic"
        GalleryItem59.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage52"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem59.Tag = "Basic"
        GalleryItem59.Value = "Basic"
        GalleryItem60.Caption = "The Bezier"
        GalleryItem60.Hint = "The Bezier"
        GalleryItem60.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage53"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem60.Tag = "The Bezier"
        GalleryItem60.Value = "The Bezier"
        GalleryItem61.Caption = "WXI"
        GalleryItem61.Hint = "WXI"
        GalleryItem61.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage54"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem61.Tag = "WXI"
        GalleryItem61.Value = "WXI"
        GalleryItem62.Caption = "WXI Compact"
        GalleryItem62.Hint = "WXI Compact"
        GalleryItem62.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage55"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem62.Tag = "WXI"
        GalleryItem62.Value = "WXI Compact"
        GalleryItem63.Caption = "Office 2019 Colorful"
        GalleryItem63.Hint = "Office 2019 Colorful"
        GalleryItem63.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage56"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem63.Tag = "Office 2019 Colorful"
        GalleryItem63.Value = "Office 2019 Colorful"
        GalleryItem64.Caption = "Office 2019 Black"
        GalleryItem64.Hint = "Office 2019 Black"
        GalleryItem64.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage57"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem64.Tag = "Office 2019 Black"
        GalleryItem64.Value = "Office 2019 Black"
        GalleryItem65.Caption = "Office 2019 White"
        GalleryItem65.Checked = True
        GalleryItem65.Hint = "Office 2019 White"
        GalleryItem65.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage58"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem65.Tag = "Office 2019 White"
        GalleryItem65.Value = "Office 2019 White"
        GalleryItem66.Caption = "Office 2019 Dark"
        GalleryItem66.Hint = "Office 2019 Dark"
        GalleryItem66.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage59"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem66.Tag = "Office 2019 Dark Gray"
        GalleryItem66.Value = "Office 2019 Dark"
        GalleryItem67.Caption = "High Contrast"
        GalleryItem67.Hint = "High Contrast"
        GalleryItem67.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage60"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem67.Tag = "High Contrast"
        GalleryItem67.Value = "High Contrast"
        GalleryItem68.Caption = "DevExpress Style"
        GalleryItem68.Hint = "DevExpress Style"
        GalleryItem68.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage61"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem68.Tag = "DevExpress Style"
        GalleryItem68.Value = "DevExpress Style"
        GalleryItem69.Caption = "DevExpress Dark Style"
        GalleryItem69.Hint = "DevExpress Dark Style"
        GalleryItem69.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage62"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem69.Tag = "DevExpress Dark Style"
        GalleryItem69.Value = "DevExpress Dark Style"
        GalleryItem70.Caption = "Office 2016 Colorful"
        GalleryItem70.Hint = "Office 2016 Colorful"
        GalleryItem70.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage63"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem70.Tag = "Office 2016 Colorful"
        GalleryItem70.Value = "Office 2016 Colorful"
        GalleryItem71.Caption = "Office 2016 Dark"
        GalleryItem71.Hint = "Office 2016 Dark"
        GalleryItem71.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage64"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem71.Tag = "Office 2016 Dark"
        GalleryItem71.Value = "Office 2016 Dark"
        GalleryItem72.Caption = "Office 2016 Black"
        GalleryItem72.Hint = "Office 2016 Black"
        GalleryItem72.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage65"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem72.Tag = "Office 2016 Black"
        GalleryItem72.Value = "Office 2016 Black"
        GalleryItem73.Caption = "Office 2013 White"
        GalleryItem73.Hint = "Office 2013 White"
        GalleryItem73.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage66"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem73.Tag = "Office 2013"
        GalleryItem73.Value = "Office 2013 White"
        GalleryItem74.Caption = "Office 2013 Dark Gray"
        GalleryItem74.Hint = "Office 2013 Dark Gray"
        GalleryItem74.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage67"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem74.Tag = "Office 2013 Dark Gray"
        GalleryItem74.Value = "Office 2013 Dark Gray"
        GalleryItem75.Caption = "Office 2013 Light Gray"
        GalleryItem75.Hint = "Office 2013 Light Gray"
        GalleryItem75.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage68"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem75.Tag = "Office 2013 Light Gray"
        GalleryItem75.Value = "Office 2013 Light Gray"
        GalleryItem76.Caption = "Office 2010 Blue"
        GalleryItem76.Hint = "Office 2010 Blue"
        GalleryItem76.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage69"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem76.Tag = "Office 2010 Blue"
        GalleryItem76.Value = "Office 2010 Blue"
        GalleryItem77.Caption = "Office 2010 Black"
        GalleryItem77.Hint = "Office 2010 Black"
        GalleryItem77.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage70"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem77.Tag = "Office 2010 Black"
        GalleryItem77.Value = "Office 2010 Black"
        GalleryItem78.Caption = "Office 2010 Silver"
        GalleryItem78.Hint = "Office 2010 Silver"
        GalleryItem78.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage71"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem78.Tag = "Office 2010 Silver"
        GalleryItem78.Value = "Office 2010 Silver"
        GalleryItem79.Caption = "Visual Studio 2013 Blue"
        GalleryItem79.Hint = "Visual Studio 2013 Blue"
        GalleryItem79.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage72"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem79.Tag = "Visual Studio 2013 Blue"
        GalleryItem79.Value = "Visual Studio 2013 Blue"
        GalleryItem80.Caption = "Visual Studio 2013 Dark"
        GalleryItem80.Hint = "Visual Studio 2013 Dark"
        GalleryItem80.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage73"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem80.Tag = "Visual Studio 2013 Dark"
        GalleryItem80.Value = "Visual Studio 2013 Dark"
        GalleryItem81.Caption = "Visual Studio 2013 Light"
        GalleryItem81.Hint = "Visual Studio 2013 Light"
        GalleryItem81.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage74"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem81.Tag = "Visual Studio 2013 Light"
        GalleryItem81.Value = "Visual Studio 2013 Light"
        GalleryItem82.Caption = "Seven Classic"
        GalleryItem82.Hint = "Seven Classic"
        GalleryItem82.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage75"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem82.Tag = "Seven Classic"
        GalleryItem82.Value = "Seven Classic"
        GalleryItem83.Caption = "Visual Studio 2010"
        GalleryItem83.Hint = "Visual Studio 2010"
        GalleryItem83.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage76"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem83.Tag = "VS2010"
        GalleryItem83.Value = "Visual Studio 2010"
        GalleryItemGroup23.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem59, GalleryItem60, GalleryItem61, GalleryItem62, GalleryItem63, GalleryItem64, GalleryItem65, GalleryItem66, GalleryItem67, GalleryItem68, GalleryItem69, GalleryItem70, GalleryItem71, GalleryItem72, GalleryItem73, GalleryItem74, GalleryItem75, GalleryItem76, GalleryItem77, GalleryItem78, GalleryItem79, GalleryItem80, GalleryItem81, GalleryItem82, GalleryItem83})
        GalleryItemGroup24.Caption = "Bonus Skins"
        GalleryItemGroup24.Visible = False
        GalleryItemGroup25.Caption = "Theme Skins"
        GalleryItemGroup25.Visible = False
        GalleryItemGroup26.Caption = "Custom Skins"
        GalleryItem84.Caption = "DevExpress Design"
        GalleryItem84.Hint = "DevExpress Design"
        GalleryItem84.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage77"), DevExpress.Utils.Svg.SvgImage)
        GalleryItem84.Tag = "DevExpress Design"
        GalleryItem84.Value = "DevExpress Design"
        GalleryItemGroup26.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem84})
        Me.DashboardSkinsBarItem3.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {GalleryItemGroup23, GalleryItemGroup24, GalleryItemGroup25, GalleryItemGroup26})
        Me.DashboardSkinsBarItem3.Gallery.ImageSize = New System.Drawing.Size(16, 16)
        Me.DashboardSkinsBarItem3.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        Me.DashboardSkinsBarItem3.Gallery.ItemImageLayout = DevExpress.Utils.Drawing.ImageLayoutMode.Default
        Me.DashboardSkinsBarItem3.Gallery.ItemImageLocation = DevExpress.Utils.Locations.Left
        SkinPaddingEdges2.Left = 8
        SkinPaddingEdges2.Right = 8
        Me.DashboardSkinsBarItem3.Gallery.ItemImagePadding = SkinPaddingEdges2
        Me.DashboardSkinsBarItem3.Gallery.ScaleImages = DevExpress.Utils.DefaultBoolean.[False]
        Me.DashboardSkinsBarItem3.Id = 663
        Me.DashboardSkinsBarItem3.ImageOptions.SvgImage = CType(resources.GetObject("DashboardSkinsBarItem3.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.DashboardSkinsBarItem3.Name = "DashboardSkinsBarItem3"
        Me.DashboardSkinsBarItem3.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'DashboardSkinDropDownButtonItem2
        '
        Me.DashboardSkinDropDownButtonItem2.Id = 664
        Me.DashboardSkinDropDownButtonItem2.Name = "DashboardSkinDropDownButtonItem2"
        '
        'DashboardSkinPaletteRibbonGalleryBarItem2
        '
        Me.DashboardSkinPaletteRibbonGalleryBarItem2.Id = 665
        Me.DashboardSkinPaletteRibbonGalleryBarItem2.Name = "DashboardSkinPaletteRibbonGalleryBarItem2"
        '
        'DateFilterTypeBarItem1
        '
        Me.DateFilterTypeBarItem1.Id = 693
        Me.DateFilterTypeBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterExactTypeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterFromTypeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterToTypeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterRangeTypeBarItem1)})
        Me.DateFilterTypeBarItem1.Name = "DateFilterTypeBarItem1"
        Me.DateFilterTypeBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'DateFilterExactTypeBarItem1
        '
        Me.DateFilterExactTypeBarItem1.Id = 694
        Me.DateFilterExactTypeBarItem1.Name = "DateFilterExactTypeBarItem1"
        '
        'DateFilterFromTypeBarItem1
        '
        Me.DateFilterFromTypeBarItem1.Id = 695
        Me.DateFilterFromTypeBarItem1.Name = "DateFilterFromTypeBarItem1"
        '
        'DateFilterToTypeBarItem1
        '
        Me.DateFilterToTypeBarItem1.Id = 696
        Me.DateFilterToTypeBarItem1.Name = "DateFilterToTypeBarItem1"
        '
        'DateFilterRangeTypeBarItem1
        '
        Me.DateFilterRangeTypeBarItem1.Id = 697
        Me.DateFilterRangeTypeBarItem1.Name = "DateFilterRangeTypeBarItem1"
        '
        'DateFilterArrangementModeBarItem1
        '
        Me.DateFilterArrangementModeBarItem1.Id = 698
        Me.DateFilterArrangementModeBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterAutoHeightArrangementModeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterHorizontalArrangementModeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterVerticalArrangementModeBarItem1)})
        Me.DateFilterArrangementModeBarItem1.Name = "DateFilterArrangementModeBarItem1"
        Me.DateFilterArrangementModeBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'DateFilterAutoHeightArrangementModeBarItem1
        '
        Me.DateFilterAutoHeightArrangementModeBarItem1.Id = 699
        Me.DateFilterAutoHeightArrangementModeBarItem1.Name = "DateFilterAutoHeightArrangementModeBarItem1"
        '
        'DateFilterHorizontalArrangementModeBarItem1
        '
        Me.DateFilterHorizontalArrangementModeBarItem1.Id = 700
        Me.DateFilterHorizontalArrangementModeBarItem1.Name = "DateFilterHorizontalArrangementModeBarItem1"
        '
        'DateFilterVerticalArrangementModeBarItem1
        '
        Me.DateFilterVerticalArrangementModeBarItem1.Id = 701
        Me.DateFilterVerticalArrangementModeBarItem1.Name = "DateFilterVerticalArrangementModeBarItem1"
        '
        'DateFilterDatePickerLocationBarItem1
        '
        Me.DateFilterDatePickerLocationBarItem1.Id = 702
        Me.DateFilterDatePickerLocationBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterFarDatePickerLocationBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterNearDatePickerLocationBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.DateFilterHiddenDatePickerLocationBarItem1)})
        Me.DateFilterDatePickerLocationBarItem1.Name = "DateFilterDatePickerLocationBarItem1"
        Me.DateFilterDatePickerLocationBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'DateFilterFarDatePickerLocationBarItem1
        '
        Me.DateFilterFarDatePickerLocationBarItem1.Id = 703
        Me.DateFilterFarDatePickerLocationBarItem1.Name = "DateFilterFarDatePickerLocationBarItem1"
        '
        'DateFilterNearDatePickerLocationBarItem1
        '
        Me.DateFilterNearDatePickerLocationBarItem1.Id = 704
        Me.DateFilterNearDatePickerLocationBarItem1.Name = "DateFilterNearDatePickerLocationBarItem1"
        '
        'DateFilterHiddenDatePickerLocationBarItem1
        '
        Me.DateFilterHiddenDatePickerLocationBarItem1.Id = 705
        Me.DateFilterHiddenDatePickerLocationBarItem1.Name = "DateFilterHiddenDatePickerLocationBarItem1"
        '
        'DateFilterEditDateTimePeriodsBarItem1
        '
        Me.DateFilterEditDateTimePeriodsBarItem1.Id = 706
        Me.DateFilterEditDateTimePeriodsBarItem1.Name = "DateFilterEditDateTimePeriodsBarItem1"
        '
        'LayoutOptionsBarItem1
        '
        Me.LayoutOptionsBarItem1.Id = 755
        Me.LayoutOptionsBarItem1.Name = "LayoutOptionsBarItem1"
        '
        'DashboardSkinsBarItem4
        '
        Me.DashboardSkinsBarItem4.Gallery.AllowHoverImages = True
        Me.DashboardSkinsBarItem4.Gallery.ColumnCount = 4
        Me.DashboardSkinsBarItem4.Gallery.FixedHoverImageSize = False
    End Sub

End Class
