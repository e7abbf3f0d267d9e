''' <summary>
''' The example's own sequence, track and block, derived from the library's base classes.
''' </summary>
Public Class ExampleSequence
    Inherits TBaseSequence

    ''' <summary>
    ''' Writes the base's _SongPosition field directly; the form calls this with the time under the
    ''' pointer when the ruler is pressed.
    ''' </summary>
    Public Sub MoveSongPointer(Time As Double)
        _SongPosition = Time
    End Sub

    ''' <summary>
    ''' The base writes its attributes first, the GUID among them, and FromXML below reads in the
    ''' same order; an attribute missing from the node leaves the property at its current value.
    ''' </summary>
    Public Overrides Sub ToXML(n As XmlNode)
        MyBase.ToXML(n)
        XMLIO.AddAttribute(n, "Name", Name)
        XMLIO.AddAttribute(n, "SequenceLenght", SequenceLenght)
    End Sub

    Public Overrides Sub FromXML(n As XmlNode)
        MyBase.FromXML(n)
        XMLIO.GetAttribute(n, "Name", Name)
        XMLIO.GetAttribute(n, "SequenceLenght", SequenceLenght)
    End Sub
End Class

Public Class ExampleTrack
    Inherits TBaseTrack

    Public Sub New(Sequence As TBaseSequence)
        MyBase.New(Sequence)
    End Sub

    Public Overrides Sub ToXML(n As XmlNode)
        MyBase.ToXML(n)
        XMLIO.AddAttribute(n, "IsContainer", IsContainer)
        XMLIO.AddAttribute(n, "LockOnTop", LockOnTop)
    End Sub

    Public Overrides Sub FromXML(n As XmlNode)
        MyBase.FromXML(n)
        XMLIO.GetAttribute(n, "IsContainer", IsContainer)
        XMLIO.GetAttribute(n, "LockOnTop", LockOnTop)
    End Sub
End Class

Public Class ExampleBlock
    Inherits TBaseBlock

    Public Overrides Sub ToXML(n As XmlNode)
        MyBase.ToXML(n)
        XMLIO.AddAttribute(n, "StartTime", StartTime)
        XMLIO.AddAttribute(n, "LengthTime", LengthTime)
    End Sub

    ''' <summary>
    ''' Only the two times are read back, not Selected, Memo_StartTime or ParentTrack; LoadSequence
    ''' attaches each block to its track through AddBlock.
    ''' </summary>
    Public Overrides Sub FromXML(n As XmlNode)
        MyBase.FromXML(n)
        XMLIO.GetAttribute(n, "StartTime", StartTime)
        XMLIO.GetAttribute(n, "LengthTime", LengthTime)
    End Sub
End Class
