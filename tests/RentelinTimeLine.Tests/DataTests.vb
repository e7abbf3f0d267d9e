Imports System.ComponentModel
Imports Rentelin.Shared.UndoRedo

''' <summary>
''' Editing blocks, saving and loading, the sequence's queries and the time codes.
''' </summary>
Public Class DataTests

    <Fact>
    Public Sub ReleaseQuantizesAndSortsBlocksAndDeleteRemovesTheSelected()
        Using h As New Host
            Dim Late As New TestBlock With {.StartTime = 12.34, .LengthTime = 1.26}
            Dim Early As New TestBlock With {.StartTime = 3.21, .LengthTime = 1}
            h.B.AddBlock(Late)
            h.B.AddBlock(Early)
            h.PaintAll()
            ' The release quantizes the track's blocks to tenths and sorts them by start. Late's
            ' start becomes Round(123.4)/10 = 12.3 and its length Round(12.6)/10 = 1.3.
            ' Memo_StartTime follows, and Early, added second, comes first.
            h.Mouse(h.TL.pBlock, "OnMouseUp", 5, Host.Row(3))
            Assert.Equal(12.3, Late.StartTime, 9)
            Assert.Equal(1.3, Late.LengthTime, 9)
            Assert.Equal(12.3, Late.Memo_StartTime, 9)
            Assert.Equal({Early, Late}, h.B.Blocks().ToArray)
            ' A new resolution quantizes again.
            Early.StartTime = 3.26
            ' Setting the resolution rounds the blocks again: 3.26 s gives Round(32.6)/10 = 3.3 s.
            h.TL.Resolution = Globals.TimeCodeResolution.Tenth_Second
            Assert.Equal(3.3, Early.StartTime, 9)
            ' Delete removes and disposes the selected blocks, each removal recorded.
            Late.Selected = True
            h.TL.DeleteSelectedBlocks()
            Assert.Equal({Early}, h.B.Blocks().ToArray)
            Assert.True(Late.Disposed)
            Assert.False(Early.Disposed)
            ' Actions is shared, so Peek reads the newest action. Index 1 is Late's place after
            ' the sort, taken before it was removed, and the target is the block list itself.
            Dim Entry = UndoManager.Actions.Peek().Entries.Single
            Assert.Same(Late, Entry.Value)
            Assert.Same(h.B.Blocks(), Entry.Target)
            Assert.Equal(1, Entry.Index)
        End Using
    End Sub

    <Fact>
    Public Sub SelectionFromRectIsOneUndoActionWithEachBlocksFormerState()
        Using h As New Host
            Dim b As New TestBlock With {.StartTime = 1, .LengthTime = 1}
            h.B.AddBlock(b)
            h.PaintAll()
            h.TL.SelectionFrame_SetPoint1(New Point(0, Host.Row(3)))
            h.TL.SelectionFrame_SetPoint2(New Point(200, Host.Row(3) + 1))
            ' The frame covers one pixel of row 3 from x 0 to 200. Record outside an open action
            ' would name the action after the member, so the name "Selection" shows that all
            ' entries of one frame go into one opened action.
            h.TL.SelectFromRect()
            Dim Action = UndoManager.Actions.Peek()
            Assert.Equal("Selection", Action.Name)
            Assert.Equal(False, Action.Entries.Single.Value)
            Assert.True(b.Selected)
        End Using
    End Sub

    <Fact>
    Public Sub TrackAndMarkerKeepTheirValuesThroughXml()
        Using h As New Host
            Dim t = h.A1
            t.TrackColor = Color.Red
            t.Height = 40 : t.Muted = True : t.Solo = True : t.Locked = True : t.Expandet = False
            Dim Doc As New XmlDocument
            Dim n = Doc.AppendChild(Doc.CreateElement("Track"))
            ' Locked set to True and Expandet set to False are both left out. Reading back
            ' therefore gives a fresh track's Locked = False and Expandet = True, while the name
            ' comes from the Text attribute.
            t.ToXML(n)
            Assert.Null(n.Attributes("Locked"))
            Assert.Null(n.Attributes("Expandet"))
            n.Attributes("Text").Value = "Renamed"
            Dim Read As New TestTrack(h.Seq, "")
            Read.FromXML(n)
            Assert.Equal(t.GUID, Read.GUID)
            Assert.Equal("Renamed", Read.Name)
            Assert.Equal(40, Read.Height)
            Assert.True(Read.Muted And Read.Solo)
            Assert.False(Read.Locked)
            Assert.True(Read.Expandet)
            Assert.Equal(Color.Red.ToArgb, Read.TrackColor.ToArgb)
            ' The brushes are rebuilt from the colour that was read, so they match the original's.
            Assert.Equal(CType(t.brush_blk_bg, SolidBrush).Color, CType(Read.brush_blk_bg, SolidBrush).Color)
            Assert.Equal(h.A.GUID, Read.ParentTrackGUID)

            Dim Marker As New TBaseSequenceMarker With {.Text = "Chorus", .MarkerTime = 12.5}
            Dim m = Doc.CreateElement("Marker")
            ' The element is created by the document but never appended, which is enough for the
            ' attribute round trip.
            Marker.ToXML(m)
            Dim ReadMarker As New TBaseSequenceMarker
            ReadMarker.FromXML(m)
            Assert.Equal(Marker.GUID, ReadMarker.GUID)
            Assert.Equal("Chorus", ReadMarker.Text)
            Assert.Equal(12.5, ReadMarker.MarkerTime)
        End Using
    End Sub

    <Fact>
    Public Sub SequenceQueries()
        Using h As New Host
            Dim s = h.Seq
            ' A1 also goes straight into C's ChildTracks list, yet it is expected once, in its
            ' place under A: A, A1, A2, B, C.
            h.C.ChildTracks.Add(h.A1)
            Assert.Equal({h.A, h.A1, h.A2, h.B, h.C}, s.GetAllTracks().ToArray)
            Assert.Same(h.A2, s.FindTrackByGUID(h.A2.GUID))
            Assert.Null(s.FindTrackByGUID(Guid.NewGuid()))
            h.A2.Solo = True
            ' TrackIsSolo and ChildMuted are read after calling CheckIfTrackIsSolo and
            ' UpdateButtonIntermediateState on each change.
            s.CheckIfTrackIsSolo()
            Assert.True(s.TrackIsSolo)
            h.A2.Solo = False
            s.CheckIfTrackIsSolo()
            Assert.False(s.TrackIsSolo)
            h.A2.Muted = True
            s.UpdateButtonIntermediateState()
            Assert.True(h.A.ChildMuted)
            h.A2.Muted = False
            s.UpdateButtonIntermediateState()
            Assert.False(h.A.ChildMuted)
        End Using
    End Sub

    <Fact>
    Public Sub CloneHasListsAndParentsOfItsOwn()
        Using h As New Host
            h.A1.AddBlock(New TestBlock With {.StartTime = 4})
            h.Seq.AllMarker.Add(New TBaseSequenceMarker)
            ' A non-unique clone copies tracks, blocks and markers with parents pointing inside
            ' the copy and GUIDs kept. Changing or clearing the copy leaves the original's three
            ' top-level tracks and the block at 4 s as they were.
            Dim Copy = CType(h.Seq.Clone(False), TBaseSequence)
            Dim CopyA = Copy.TracksInHirachy(0)
            Assert.NotSame(h.A, CopyA)
            Assert.NotSame(h.Seq.AllMarker(0), Copy.AllMarker(0))
            Dim CopyA1 = CopyA.ChildTracks(0)
            Assert.NotSame(h.A1, CopyA1)
            Assert.Same(CopyA, CopyA1.ParentTrack)
            Assert.Same(CopyA1, CopyA1.Blocks(0).ParentTrack)
            CopyA1.Blocks(0).StartTime = 9
            Assert.Equal(4.0, h.A1.Blocks(0).StartTime)
            Copy.TracksInHirachy.Clear()
            Assert.Equal(3, h.Seq.TracksInHirachy.Count)
            Assert.Equal(h.A.GUID, CopyA.GUID)
            ' A unique clone takes a new GUID, and its children's ParentTrackGUID follows it.
            Dim UniqueA = CType(h.A.Clone(True), TBaseTrack)
            Assert.NotEqual(h.A.GUID, UniqueA.GUID)
            Assert.Equal(UniqueA.GUID, UniqueA.ChildTracks(0).ParentTrackGUID)
        End Using
    End Sub

    <Fact>
    Public Sub PropertyGridShowsAndReadsTheLengthAsTimeCode()
        Dim Converter = TypeDescriptor.GetProperties(GetType(TBaseSequence))("SequenceLenght").Converter
        ' At tenths, 3725.07 s is Round(37250.7) = 37251 steps: 3725 s is 01:02:05, and the one
        ' step left gives ".1".
        Assert.Equal("01:02:05.1", Converter.ConvertToString(3725.07))
        ' The parts are summed as (0·60 + 1)·60 + 30.5 = 90.5 s, and a single part is read as
        ' plain seconds.
        Assert.Equal(90.5, CDbl(Converter.ConvertFromString("00:01:30.5")))
        Assert.Equal(42.0, CDbl(Converter.ConvertFromString("42")))
    End Sub

    <Fact>
    Public Sub TimeCodesRoundToTheResolution()
        Assert.Equal("01:02:05.1", New Globals.TTimeCode(3725.07, Globals.TimeCodeResolution.Tenth_Second).ToString)
        ' At 100 steps, 372507 steps leave 7, padded to two digits (the length of "99") as "07".
        ' 59.96 s rounds to 600 tenths, a full minute. −5 s gives 50 steps and a leading minus.
        Assert.Equal("01:02:05.07", New Globals.TTimeCode(3725.07, Globals.TimeCodeResolution.QuarterFrame).ToString)
        Assert.Equal("00:01:00.0", New Globals.TTimeCode(59.96, Globals.TimeCodeResolution.Tenth_Second).ToString)
        Assert.Equal("-00:00:05.0", New Globals.TTimeCode(-5, Globals.TimeCodeResolution.Tenth_Second).ToString)
        Using h As New Host
            ' TimeToTimeCodeString reads the resolution from Core.TimeLine, so it is called while
            ' a Host is open; the single digit after the point shows tenths.
            Assert.Equal("00:00:05.0", Core.TimeToTimeCodeString(5))
        End Using
    End Sub
End Class
