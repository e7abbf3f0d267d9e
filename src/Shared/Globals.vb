Imports Rentelin.Shared

Namespace Global.Globals

    ''' <summary>
    ''' Steps per second of a time code.
    ''' </summary>
    Public Enum TimeCodeResolution
        Tenth_Second = 10
        ''' <summary>A quarter of a frame at 25 frames a second.</summary>
        QuarterFrame = 100
    End Enum

    ''' <summary>
    ''' Base of everything a show is made of: each object has a GUID of its own, which ToXML and
    ''' FromXML write and read so that an object read back keeps its identity.
    ''' </summary>
    Public Class TBaseShowTime
        <System.ComponentModel.Browsable(False)>
        Public Property GUID As Guid = Guid.NewGuid()

        ''' <summary>
        ''' A member-wise copy; a unique clone gets a GUID of its own.
        ''' </summary>
        Public Overridable Function Clone(UniqueClone As Boolean) As Object
            Dim Ret = CType(Me.MemberwiseClone(), TBaseShowTime)
            If UniqueClone Then Ret.GUID = Guid.NewGuid()
            Return Ret
        End Function

        Public Overridable Sub ToXML(n As XmlNode)
            XMLIO.AddAttribute(n, "GUID", GUID)
        End Sub

        Public Overridable Sub FromXML(n As XmlNode)
            XMLIO.GetAttribute(n, "GUID", GUID)
        End Sub
    End Class

    ''' <summary>
    ''' A time in seconds shown as hh:mm:ss and the step within the second, rounded to the
    ''' resolution: 3725.07 s is "01:02:05.1" in tenths and "01:02:05.07" in quarter frames.
    ''' </summary>
    Public Class TTimeCode
        Private _Time As Double
        Private _Resolution As TimeCodeResolution

        Public Sub New(Time As Double, Resolution As TimeCodeResolution)
            _Time = Time
            _Resolution = Resolution
        End Sub

        Public Overrides Function ToString() As String
            Dim Steps As Long = CLng(Math.Round(Math.Abs(_Time) * _Resolution))
            Dim Seconds As Long = Steps \ _Resolution
            Dim Digits As Integer = CStr(_Resolution - 1).Length
            Dim s As String = String.Format("{0:00}:{1:00}:{2:00}.{3}", Seconds \ 3600, (Seconds \ 60) Mod 60, Seconds Mod 60,
                                            (Steps Mod _Resolution).ToString(New String("0"c, Digits)))
            If _Time < 0 AndAlso Steps > 0 Then s = "-" & s
            Return s
        End Function
    End Class

    Public Class Fonts
        Public Shared DefaultFont As Font = SystemFonts.DefaultFont
        Public Shared BigFont As Font = New Font(SystemFonts.DefaultFont.FontFamily, 14)
    End Class

    Namespace GDIHelper
        Public Class GDITools
            ''' <summary>
            ''' Each channel moved Percent percent of the way towards black.
            ''' </summary>
            Public Shared Function SaturateColor(BaseColor As Color, Percent As Integer) As Color
                Dim f As Double = (100 - Percent) / 100
                Return Color.FromArgb(BaseColor.A, CInt(BaseColor.R * f), CInt(BaseColor.G * f), CInt(BaseColor.B * f))
            End Function

            ''' <summary>
            ''' Each channel moved Factor of the way towards white, with the given alpha.
            ''' </summary>
            Public Shared Function WhiteScaleColor(BaseColor As Color, Factor As Double, Alpha As Integer) As Color
                Return Color.FromArgb(Alpha, CInt(BaseColor.R + (255 - BaseColor.R) * Factor),
                                      CInt(BaseColor.G + (255 - BaseColor.G) * Factor), CInt(BaseColor.B + (255 - BaseColor.B) * Factor))
            End Function
        End Class
    End Namespace

End Namespace
