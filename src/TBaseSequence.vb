' Defines an abstract base for a sequence: it holds a tree of tracks, a list of markers, and
' settings for beat lines, length and editor resolution that the property grid shows through
' attributes. GetAllTracks flattens the track tree by walking it recursively. CheckIfTrackIsSolo,
' FindTrackByGUID and UpdateButtonIntermediateState all read that flat list, so they reach nested
' tracks as well as top-level ones. Clone deep-copies both lists so the copy shares no tracks or
' markers with the source. A marker class places itself on the timeline and writes itself to and
' from XML.
Imports System.ComponentModel
Imports Rentelin.Shared
Imports System.Xml


Public MustInherit Class TBaseSequence
	Inherits Globals.TBaseShowTime
#Region "Base Declarations"

    Public Enum SequencePlayStates
		[Stop] = 0
		Play = 1
		Recording = 2
		Pause = 3
	End Enum

	''' <summary>
	''' Each value equals the numerator shown in its Description, not the number in its name. For
	''' example, T5 is 6 for "6/4" and T6 is 8 for "8/4".
	''' </summary>
	Public Enum BeatTackt
		<Description("1/4")>
		T1 = 1
		<Description("2/4")>
		T2 = 2
		<Description("3/4")>
		T3 = 3
		<Description("4/4")>
		T4 = 4
		<Description("6/4")>
		T5 = 6
		<Description("8/4")>
		T6 = 8
	End Enum

#End Region

#Region "Privates"

    Protected Friend _SongPosition As Double = 0
	Protected Friend _State As SequencePlayStates = SequencePlayStates.Stop
	Private _Name As String

#End Region

#Region "Beat Lines"

    Private _BeatLine_BeatsPerMinute As Single = 60
	Private _BeatLine_StartTimeOffset As Double = 0
	Private _BeatLine_Visible As Boolean = False

    Private _BeatLine_Tackt As BeatTackt = BeatTackt.T1

#End Region

    Private _SequenceLenght As Double = 30
	Private _EditorResolution As Globals.TimeCodeResolution = Globals.TimeCodeResolution.Tenth_Second

#Region "Properties"

#Region "Beat Lines"

    <Category("Beat Lines")> <DisplayName("Beats per Minute")>
	Public Property BeatLine_BeatsPerMinute() As Single
		Get
			Return _BeatLine_BeatsPerMinute
		End Get
		Set(ByVal Value As Single)
			_BeatLine_BeatsPerMinute = Value
		End Set
	End Property

	<Category("Beat Lines")> <DisplayName("Begin by Time (sec.)")>
	Public Property BeatLine_StartTimeOffset() As Double
		Get
			Return _BeatLine_StartTimeOffset
		End Get
		Set(ByVal Value As Double)
			_BeatLine_StartTimeOffset = Value
		End Set
	End Property
	<Category("Beat Lines")> <DisplayName("Show Beat Lines")>
	Public Property BeatLine_Visible() As Boolean
		Get
			Return _BeatLine_Visible
		End Get
		Set(ByVal Value As Boolean)
			_BeatLine_Visible = Value
		End Set
	End Property

	<Category("Beat Lines")> <DisplayName("Beat")>
	Public Property BeatLine_Tackt() As BeatTackt
		Get
			Return _BeatLine_Tackt
		End Get
		Set(ByVal Value As BeatTackt)
			_BeatLine_Tackt = Value
		End Set
	End Property
#End Region

    <DisplayName("Sequence Length")>
    <TypeConverter(GetType(FormatSecond))> Public Property SequenceLenght() As Double
        Get
            Return _SequenceLenght
        End Get
        Set(ByVal Value As Double)
            _SequenceLenght = Value
        End Set
    End Property

    Public Property EditorResolution As Globals.TimeCodeResolution
        Get
            Return _EditorResolution
        End Get

        Set(ByVal Value As Globals.TimeCodeResolution)
            _EditorResolution = Value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Holds only the top-level tracks. Nested tracks are reached through each track's ChildTracks.
    ''' </summary>
    Public TracksInHirachy As New List(Of TBaseTrack)

    Public AllMarker As New List(Of TBaseSequenceMarker)

    Public IsMultiBlockSelected As Boolean = False
	Public TrackIsSolo As Boolean = False

	''' <summary>
	''' Sets the flag if any track at any depth has Solo set, and stops at the first one found.
	''' </summary>
	Public Sub CheckIfTrackIsSolo()
		TrackIsSolo = False
		For Each TRK In GetAllTracks()
			If (TRK.Solo = True) Then TrackIsSolo = True : Exit For
		Next
	End Sub

	Public Function GetState() As SequencePlayStates
		Return _State
	End Function
  ''' <summary>
  ''' Builds a new list on every call, in depth-first order, with each parent before its children.
  ''' </summary>
  Public Function GetAllTracks() As List(Of TBaseTrack)
    Dim Ret As New List(Of TBaseTrack)
    For Each TRK In TracksInHirachy
      AddTrackToList(Ret, TRK)
    Next
    Return Ret
  End Function

  ''' <summary>
  ''' Returns the first match in depth-first order, or Nothing if no track has that GUID.
  ''' </summary>
  Public Function FindTrackByGUID(GUID As System.Guid) As TBaseTrack
    For Each TRK In GetAllTracks()
      If (TRK.GUID = GUID) Then Return TRK
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' The Contains check keeps a track from being added twice if it is reachable more than once. The
  ''' recursion then carries the walk below the first level of children.
  ''' </summary>
  Private Sub AddTrackToList(lst As List(Of TBaseTrack), TRK As TBaseTrack)
    If Not (lst.Contains(TRK) = True) Then lst.Add(TRK)
    'Iterator geht nur 1 level tief
    For Each TrackChild In TRK.ChildTracks()
      AddTrackToList(lst, TrackChild)
    Next
  End Sub

  ''' <summary>
  ''' Clears the three Child flags on every track, then sets each flag if any track in that track's
  ''' own GetAllTracks list has the matching state. After that it rebuilds the track's drawing
  ''' resources so the new flags show.
  ''' </summary>
  Friend Sub UpdateButtonIntermediateState()
    For Each TRK In GetAllTracks()
      TRK.ChildLocked = False
      TRK.ChildMuted = False
      TRK.ChildSolo = False
      For Each TRK_Child In TRK.GetAllTracks()
        If (TRK_Child.Muted = True) Then TRK.ChildMuted = True
        If (TRK_Child.Locked = True) Then TRK.ChildLocked = True
        If (TRK_Child.Solo = True) Then TRK.ChildSolo = True
      Next
      TRK.UpdateBlockDrawingResources()
    Next
  End Sub

  ''' <summary>
  ''' The base clone is followed by fresh lists. Without them, the copy would share the same List
  ''' instances with the original. Tracks and markers are always cloned with False, whatever value
  ''' UniqueClone has.
  ''' </summary>
  Public Overrides Function Clone(UniqueClone As Boolean) As Object
    Dim Ret = CType(MyBase.Clone(UniqueClone), TBaseSequence)
    Ret.TracksInHirachy = New List(Of TBaseTrack)
    For Each itm In TracksInHirachy
      Ret.TracksInHirachy.Add(CType(itm.Clone(False), TBaseTrack))
    Next
    Ret.AllMarker = New List(Of TBaseSequenceMarker)
    For Each itm In AllMarker
      Ret.AllMarker.Add(CType(itm.Clone(False), TBaseSequenceMarker))
    Next
    Return Ret
  End Function
End Class

  Public Class TBaseSequenceMarker
    Inherits Globals.TBaseShowTime

#Region "Properties"
    Public Property Text As String
    Public Property MarkerTime As Double
    Public DrawingRectangle As Rectangle
#End Region

#Region "Virtual"
    Public Overridable Sub OnPaint(g As Graphics)
      Dim Time As Double = Me.MarkerTime
      ' The time is snapped to the timeline resolution and then shifted so it is relative to the
      ' left edge of the visible range. For example, if TimeLeft is 10 and the snapped time is
      ' 12.5, the marker is placed at the pixel offset for 2.5.
      Time = Core.GetQuantizeTime(Core.TimeLine.Resolution, Time) - Core.TimeLeft
      Dim XPos As Integer = Core.TimeToPixel(Time)
      ' The hit and draw area is a fixed 30 pixels wide and spans the full height of the marker
      ' panel.
      Me.DrawingRectangle = New Rectangle(XPos, 0, 30, Core.TimeLine.pMarker.Height)
    End Sub

    ''' <summary>
    ''' The base attributes are written first. FromXML reads the same attribute names in the same
    ''' order.
    ''' </summary>
    Public Overrides Sub ToXML(ByVal n As System.Xml.XmlNode)
      MyBase.ToXML(n)
      XMLIO.AddAttribute(n, "Text", Text)
      XMLIO.AddAttribute(n, "MarkerTime", MarkerTime)
    End Sub

    Public Overrides Sub FromXML(ByVal n As System.Xml.XmlNode)
      MyBase.FromXML(n)
      XMLIO.GetAttribute(n, "Text", Text)
      XMLIO.GetAttribute(n, "MarkerTime", MarkerTime)
    End Sub
#End Region

  End Class
