' Holds two settings objects: one for a bar's min, max, step and value, and one for a text panel's
' label, auto-size, width and alignment. Each raises a parameterless change event from its setters
' and is paired with an ExpandableObjectConverter subclass, so a property grid can expand it and
' turn it into and back from a comma-separated string in a fixed field order. The BarClass setters
' call one another to keep min no greater than max and value no greater than max, so one
' assignment can raise several change events. The converters build a fresh instance and assign
' fields in string order, so an earlier field's rules can adjust a later one.
Imports System.ComponentModel

<TypeConverter(GetType(BarClassConverter))> _
Public Class BarClass

    Public Event BarClassChanged()

    <RefreshProperties(RefreshProperties.All)> _
    Public Property BarMin() As Integer
        Set(ByVal Value As Integer)
            ' The early exit stops the BarMin and BarMax setters from calling each other forever:
            ' the second call finds the value already equal.
            If _Min <> Value Then
                _Min = Value
                ' Raising the max through its property also clamps the value. For example, with
                ' max 10 and value 8, setting min to 15 gives max 15, and value 8 is left as it
                ' is. Events fire from BarMax and then from here.
                If _Min > _Max Then BarMax = _Min
                RaiseEvent BarClassChanged()
            End If
        End Set
        Get
            Return _Min
        End Get
    End Property

    <RefreshProperties(RefreshProperties.All)> _
    Public Property BarMax() As Integer
        Set(ByVal Value As Integer)
            If _Max <> Value Then
                _Max = Value
                ' For example, with min 5, max 10 and value 8, setting max to 3 sets min to 3 and
                ' then value to 3. This raises three events: from BarMin, from BarValue and from
                ' here.
                If _Max < _Min Then BarMin = _Max
                If _Value > _Max Then BarValue = _Max
                RaiseEvent BarClassChanged()
            End If
        End Set
        Get
            Return _Max
        End Get
    End Property

    <RefreshProperties(RefreshProperties.All)> _
    Public Property BarStep() As Integer
        Set(ByVal Value As Integer)
            If _Step <> Value Then
                _Step = Value
                RaiseEvent BarClassChanged()
            End If
        End Set
        Get
            Return _Step
        End Get
    End Property

    <RefreshProperties(RefreshProperties.All)> _
    Public Property BarValue() As Integer
        Set(ByVal Value As Integer)
            If _Value <> Value Then
                _Value = Value
                ' The comparison above uses the incoming number before clamping. Setting 20 when
                ' max is 10 and value is already 10 still stores 10 and raises the event.
                If _Value > _Max Then _Value = _Max
                RaiseEvent BarClassChanged()
            End If
        End Set
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' All four fields start at zero, so a new instance has an empty range that any positive max
    ''' widens.
    ''' </summary>
    Private _Step As Integer = 0
    Private _Value As Integer = 0
    Private _Max As Integer = 0
    Private _Min As Integer = 0
End Class

Class BarClassConverter
    Inherits ExpandableObjectConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
       ByVal destinationType As Type) As Boolean

        If destinationType Is GetType(BarClass) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, _
      ByVal sourceType As Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try

                Dim s As String = CType(value, String)
                ' Expected layout is "Max,Min,Step,Value", the same order ConvertTo writes.
                Dim values() As String = Split(s, ",", , CompareMethod.Binary)
                If Not IsNothing(values) Then
                    Dim BarV As New BarClass
                    ' On a fresh zero instance, setting max first means a later min can push max
                    ' up. For example, "3,5,1,2" ends with max 5, min 5, step 1 and value 2.
                    If Not IsNothing(values(0)) Then BarV.BarMax = CInt(values(0))
                    If Not IsNothing(values(1)) Then BarV.BarMin = CInt(values(1))
                    If Not IsNothing(values(2)) Then BarV.BarStep = CInt(values(2))
                    If Not IsNothing(values(3)) Then BarV.BarValue = CInt(values(3))
                    Return BarV
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                ' With fewer than four fields, the indexing throws, and a non-numeric field makes
                ' CInt throw. Either case is reported here as an ArgumentException.
                Throw New ArgumentException("Can not convert '" & value.ToString() & "' to type BarClass")
            End Try
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    ' Overrides the ConvertTo method of TypeConverter.
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, _
      ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) AndAlso TypeOf value Is BarClass Then
            Dim BarValues As BarClass = CType(value, BarClass)
            ' For example, max 100, min 0, step 5 and value 40 give "100,0,5,40".
            Return _
                String.Concat(BarValues.BarMax.ToString(), ",", _
                              BarValues.BarMin.ToString(), ",", _
                              BarValues.BarStep.ToString(), ",", _
                              BarValues.BarValue.ToString)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class


''' <summary>
''' This class keeps no invariants between properties. Each setter stores its value and raises
''' TextClassChanged, even when the value is unchanged.
''' </summary>
<TypeConverter(GetType(TextClassConverter))> _
Public Class TextClass
    <RefreshProperties(RefreshProperties.All)> _
    Public Property TextLabel() As String
        Set(ByVal Value As String)
            _TextLabel = Value
            RaiseEvent TextClassChanged()
        End Set
        Get
            Return _TextLabel
        End Get
    End Property

    <RefreshProperties(RefreshProperties.All)> _
    Public Property TextPanelAutoSize() As Boolean
        Set(ByVal Value As Boolean)
            _TextPanelAutoSize = Value
            RaiseEvent TextClassChanged()
        End Set
        Get
            Return _TextPanelAutoSize
        End Get
    End Property

    <RefreshProperties(RefreshProperties.All)> _
    Public Property TextPanelWidth() As Integer
        Set(ByVal Value As Integer)
            _TextPanelWidth = Value
            ' While auto-size is on, a width change is stored silently, because no listener is
            ' told about it.
            If Not(_TextPanelAutoSize) Then RaiseEvent TextClassChanged()
        End Set
        Get
            Return _TextPanelWidth
        End Get
    End Property

    Public Enum HeaderAlignmentType
        Left = 0
        Center = 1
        Right = 2
    End Enum

    <Category("Text Panel"), _
    Description("Horizontal Text alignment"), _
    RefreshProperties(RefreshProperties.All), _
    DefaultValue(GetType(HeaderAlignmentType), "Left") _
    > _
    Public Property TextPanelAlignment() As HeaderAlignmentType
        Set(ByVal Value As HeaderAlignmentType)
            _TextPanelAlignment = Value
            RaiseEvent TextClassChanged()
        End Set
        Get
            Return _TextPanelAlignment
        End Get
    End Property

    Private _TextLabel As String
    ''' <summary>
    ''' This starts True, so a width set before auto-size is turned off raises no event.
    ''' </summary>
    Private _TextPanelAutoSize As Boolean = True
    Private _TextPanelWidth As Integer
    Private _TextPanelAlignment As HeaderAlignmentType = HeaderAlignmentType.Left
    ''' <summary>
    ''' RefreshProperties.All on the properties tells a property grid to re-read every property
    ''' after any one of them changes.
    ''' </summary>
    Public Event TextClassChanged()

End Class

Class TextClassConverter
    Inherits ExpandableObjectConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
       ByVal destinationType As Type) As Boolean

        If destinationType Is GetType(TextClass) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, _
      ByVal sourceType As Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try

                Dim s As String = CType(value, String)
                ' Expected layout is "Label,AutoSize,Width,Alignment", for example
                ' "Caption,False,120,Center".
                Dim values() As String = Split(s, ",", , CompareMethod.Binary)
                If Not IsNothing(values) Then
                    Dim TextV As New TextClass
                    If Not IsNothing(values(0)) Then TextV.TextLabel = values(0)
                    ' Auto-size is set before width, so with "False" the width assignment after it
                    ' raises its change event.
                    If Not IsNothing(values(1)) Then TextV.TextPanelAutoSize = CBool(values(1))
                    ' The string is assigned to an Integer property through an implicit
                    ' conversion, which throws on non-numeric text and is caught below.
                    If Not IsNothing(values(2)) Then TextV.TextPanelWidth = values(2)
                    ' Enum.Parse expects a member name such as "Center", which is what ConvertTo
                    ' writes through the enum's ToString.
                    If Not IsNothing(values(3)) Then TextV.TextPanelAlignment = CType([Enum].Parse(GetType(TextClass.HeaderAlignmentType), values(3)), TextClass.HeaderAlignmentType)
                    Return TextV
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Throw New ArgumentException("Can not convert '" & value.ToString() & "' to type TextClass")
            End Try
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    ' Overrides the ConvertTo method of TypeConverter.
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, _
      ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) AndAlso TypeOf value Is TextClass Then
            Dim TextValues As TextClass = CType(value, TextClass)

            ' String.Concat treats a Nothing label as empty, so an unset label yields a string
            ' that starts with a comma.
            Return _
                String.Concat(TextValues.TextLabel, ",", _
                              TextValues.TextPanelAutoSize.ToString(), ",", _
                              TextValues.TextPanelWidth.ToString(), ",", _
                              TextValues.TextPanelAlignment.ToString)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class
