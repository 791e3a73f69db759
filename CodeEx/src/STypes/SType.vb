' Looks up, reads, writes and enumerates an object's properties by name through
' System.ComponentModel TypeDescriptor. Discover does one-off lookups against a type argument and
' builds TDWrapper instances. A TDWrapper keeps one PropertyDescriptorCollection and reuses it
' across calls. The GetValue, SetValue and GetPropertyType members swallow exceptions, so an
' unknown name reads as Nothing and a failed set does nothing. ActionAllProperties passes each
' descriptor to an IActionDoer, which is how LMRegistry.ReadAll visits every property.
Namespace STypes
''' a class to hold a typedescriptor and allow user to manipulate the objects and types 
Public Class Discover
    Public Shared Function GetValue(Of t)(sprop As String, obj As Object) As Object
        Try
            Return ComponentModel.TypeDescriptor.GetProperties(GetType(t))(sprop).GetValue(obj)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Sub SetValue(Of t)(sprop As String, objPar As Object, objchild As Object)
        Try
            ComponentModel.TypeDescriptor.GetProperties(GetType(t))(sprop).SetValue(objPar, objchild)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' An unknown name throws here instead of returning False. The match is exact, so a derived
    ''' property type returns False.
    ''' </summary>
    Public Shared Function IsPropertyType(Of t, c)(sprop As String) As Boolean
        Dim pt = ComponentModel.TypeDescriptor.GetProperties(GetType(t))(sprop).PropertyType
        If pt Is GetType(c) Then Return True
        Return False
    End Function
    Public Shared Function GetPropertyType(Of t)(sprop As String) As Type
        Try
            Return ComponentModel.TypeDescriptor.GetProperties(GetType(t))(sprop).PropertyType
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function GetProperties(Of t)() As ComponentModel.PropertyDescriptorCollection
        Return ComponentModel.TypeDescriptor.GetProperties(GetType(t))
    End Function
    Public Shared Function GetWrapper(Of t)() As TDWrapper
        Return New TDWrapper(ComponentModel.TypeDescriptor.GetProperties(GetType(t)))
    End Function
    Public Shared Function GetWrapper(stype As Type) As TDWrapper
        Return New TDWrapper(ComponentModel.TypeDescriptor.GetProperties(stype))
    End Function

    ''' <summary>
    ''' Returns a boxed zero of the exact type, for example CShort(0) for Short, so that unboxing to
    ''' that type works. Reference types other than String, and value types not listed such as Long,
    ''' get Nothing.
    ''' </summary>
    Public Shared Function GetDefaultValue(stype As Type) As Object

        If stype Is GetType(Integer) Then Return 0
        If stype Is GetType(Short) Then Return CShort(0)
        If stype Is GetType(String) Then Return ""
        If stype Is GetType(Boolean) Then Return False
        If stype Is GetType(Double) Then Return 0.0
        If stype Is GetType(Single) Then Return 0.0F
        If stype Is GetType(Byte) Then Return CByte(0)

        Return Nothing

    End Function

End Class
Public Class TDWrapper

    Private _pdc As ComponentModel.PropertyDescriptorCollection
    Public Sub New(pdc As ComponentModel.PropertyDescriptorCollection)
        _pdc = pdc
    End Sub

    ''' <summary>
    ''' Attribute.TypeId is the attribute's Type by default, so callers pass something like
    ''' GetType(RequiredAttribute). An unknown property name throws.
    ''' </summary>
    Public Function GetAttribute(sprop As String, typid As Object) As Attribute

        Dim propdesc As ComponentModel.PropertyDescriptor = _pdc(sprop)
        For Each att In propdesc.Attributes
            Dim ab = TryCast(att, Attribute)
            If ab Is Nothing Then Continue For
            If ab.TypeId.Equals(typid) Then Return ab
        Next
        Return Nothing
    End Function
    Public Function IsPropertyType(Of t)(prop As String) As Boolean
        ' The null-conditional returns False for an unknown name instead of throwing.
        Dim pt = _pdc(prop)?.PropertyType
        Return pt Is GetType(t)
    End Function
    Public Function Containsproperty(prop As String) As Boolean
        Return _pdc(prop) IsNot Nothing
    End Function
    Public ReadOnly Property PD(prop As String) As ComponentModel.PropertyDescriptor
        Get
            Return _pdc(prop)
        End Get
    End Property
    Public ReadOnly Property PDC As ComponentModel.PropertyDescriptorCollection
        Get
            Return _pdc
        End Get
    End Property
    Public Function GetValue(sprop As String, obj As Object) As Object
        Try
            Return _pdc(sprop).GetValue(obj)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Sub SetValue(sprop As String, objPar As Object, objchild As Object)
        Try
            _pdc(sprop).SetValue(objPar, objchild)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Properties are copied one at a time. A source property that cannot be read sets Nothing on
    ''' the target, and a failed set is skipped silently.
    ''' </summary>
    Public Sub Copy(lstprop As IEnumerable(Of String), Source As Object, Target As Object)
        For Each s In lstprop
            SetValue(s, Target, GetValue(s, Source))
        Next
    End Sub
    Public Function GetPD(sprop As String) As ComponentModel.PropertyDescriptor
        Return _pdc(sprop)
    End Function

    ''' <summary>
    ''' Descriptors are visited in collection order, and obj goes to each action unchanged.
    ''' </summary>
    Public Sub ActionAllProperties(obj As Object, ia As IActionDoer, actionType As Object)
        For Each o As ComponentModel.PropertyDescriptor In _pdc
            ia.ActionObject(o, obj, actionType)
        Next

    End Sub

    Public Interface IActionDoer
        Sub ActionObject(pd As ComponentModel.PropertyDescriptor, obj As Object, actionType As Object)
    End Interface
End Class




End Namespace
