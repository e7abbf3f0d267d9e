Imports System.ComponentModel

Namespace Global.Rentelin.Shared

    ''' <summary>
    ''' Reads and writes values as attributes of an element, numbers in the invariant culture, a
    ''' Color as its ARGB integer and a Guid in its "D" form.
    ''' </summary>
    Public Class XMLIO
        ''' <summary>
        ''' Nothing is written when a DefaultValue is given and equals Value.
        ''' </summary>
        Public Shared Sub AddAttribute(n As XmlNode, Name As String, Value As Object, Optional DefaultValue As Object = Nothing)
            If DefaultValue IsNot Nothing AndAlso DefaultValue.Equals(Value) Then Exit Sub
            Dim s As String
            If TypeOf Value Is Color Then
                s = CType(Value, Color).ToArgb().ToString(CultureInfo.InvariantCulture)
            ElseIf TypeOf Value Is Guid Then
                s = CType(Value, Guid).ToString("D")
            Else
                s = Convert.ToString(Value, CultureInfo.InvariantCulture)
            End If
            CType(n, XmlElement).SetAttribute(Name, s)
        End Sub

        ''' <summary>
        ''' Each overload leaves Value as it was when the attribute is missing.
        ''' </summary>
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As String)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = a.Value
        End Sub
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As Double)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = Double.Parse(a.Value, CultureInfo.InvariantCulture)
        End Sub
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As Integer)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = Integer.Parse(a.Value, CultureInfo.InvariantCulture)
        End Sub
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As Boolean)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = Boolean.Parse(a.Value)
        End Sub
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As Guid)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = Guid.Parse(a.Value)
        End Sub
        Public Shared Sub GetAttribute(n As XmlNode, Name As String, ByRef Value As Color)
            Dim a As XmlAttribute = n.Attributes(Name)
            If a IsNot Nothing Then Value = Color.FromArgb(Integer.Parse(a.Value, CultureInfo.InvariantCulture))
        End Sub
    End Class

    ''' <summary>
    ''' Shows seconds as a time code in tenths of a second, and takes such a time code, or a plain
    ''' number of seconds, back.
    ''' </summary>
    Public Class FormatSecond
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            If Not TypeOf value Is String Then Return MyBase.ConvertFrom(context, culture, value)
            Dim s As String = CStr(value).Trim()
            Dim Sign As Double = If(s.StartsWith("-"), -1, 1)
            Dim Seconds As Double = 0
            For Each Part As String In s.TrimStart("-"c).Split(":"c)
                Seconds = Seconds * 60 + Double.Parse(Part, CultureInfo.InvariantCulture)
            Next
            Return Sign * Seconds
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is Double Then
                Return New Globals.TTimeCode(CDbl(value), Globals.TimeCodeResolution.Tenth_Second).ToString()
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    Namespace UndoRedo

        ''' <summary>
        ''' One recorded change: the object (or the list) it was made to, the member (or Nothing for
        ''' a removal from a list), the value before it (or the removed object) and its index.
        ''' </summary>
        Public Class UndoEntry
            Public Target As Object
            Public Member As String
            Public Value As Object
            Public Index As Integer
        End Class

        Public Class UndoAction
            Public Name As String
            Public Entries As New List(Of UndoEntry)
        End Class

        ''' <summary>
        ''' Records named actions; EndAction puts the open action on Actions, newest on top.
        ''' </summary>
        Public Class UndoManager
            Public Shared ReadOnly Actions As New Stack(Of UndoAction)
            Private Shared OpenAction As UndoAction

            Public Shared Sub BeginAction(Name As String)
                OpenAction = New UndoAction With {.Name = Name}
            End Sub

            ''' <summary>
            ''' Records the present value of a property or a field of Obj.
            ''' </summary>
            Public Shared Sub BeforePropertyChange(Obj As Object, PropertyName As String)
                Dim Value As Object
                Dim p = Obj.GetType().GetProperty(PropertyName)
                If p IsNot Nothing Then
                    Value = p.GetValue(Obj, Nothing)
                Else
                    Value = Obj.GetType().GetField(PropertyName).GetValue(Obj)
                End If
                Record(New UndoEntry With {.Target = Obj, .Member = PropertyName, .Value = Value}, PropertyName)
            End Sub

            ''' <summary>
            ''' Records the removal of Obj from List, with its index; call it before the removal.
            ''' </summary>
            Public Shared Sub DeleteObject(List As IList, Obj As Object)
                Record(New UndoEntry With {.Target = List, .Value = Obj, .Index = List.IndexOf(Obj)}, "Delete")
            End Sub

            Public Shared Sub EndAction()
                If OpenAction Is Nothing Then Exit Sub
                Actions.Push(OpenAction)
                OpenAction = Nothing
            End Sub

            ''' <summary>
            ''' Without an open action the entry is an action of its own.
            ''' </summary>
            Private Shared Sub Record(Entry As UndoEntry, Name As String)
                If OpenAction Is Nothing Then
                    BeginAction(Name)
                    OpenAction.Entries.Add(Entry)
                    EndAction()
                Else
                    OpenAction.Entries.Add(Entry)
                End If
            End Sub
        End Class
    End Namespace

End Namespace
