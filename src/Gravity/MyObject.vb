' Wraps a single comparable value (a generic T, an Integer or a Double) so it can be cloned and
' tested for equality. In each class, Clone builds a new wrapper with the same data, and CompareTo
' clones both sides and compares their data. Equals and the = operator turn that result into a
' Boolean, and <> is the negation of =.
Namespace Gravity
    Public Class MyObject(Of T As {IComparable, ICloneable})
        Implements IComparable
        Implements ICloneable

        ''' <summary>
        ''' Clone assigns this field directly. When T is a reference type, the clone shares the same
        ''' data object, because T's own Clone is not called.
        ''' </summary>
        Public data As T

        Public Sub New()
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim tmp As New MyObject(Of T)
            tmp.data = data
            Return tmp
        End Function

        ''' <summary>
        ''' Returns only 0 (equal) or 1 (different), never a negative value, so it cannot order
        ''' items for sorting. obj is cloned late bound, so it must expose a Clone that returns this
        ''' same wrapper type. Nothing gives 1.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim i As Integer = 0
            If obj Is Nothing Then Return 1
            Dim t1 As MyObject(Of T) = Clone()
            Dim t2 As MyObject(Of T) = obj.Clone
            If Not t1.data.CompareTo(t2.data) = 0 Then i = i Or 1
            Return i
        End Function

        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim t As Integer = CompareTo(obj)

            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' lh must not be Nothing, since its CompareTo is called on it and would raise
        ''' NullReferenceException. An rh of Nothing just gives False.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal lh As MyObject(Of T), ByVal rh As MyObject(Of T)) As Boolean
            Dim t As Integer = lh.CompareTo(rh)
            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Operator
        Public Overloads Shared Operator <>(ByVal lh As MyObject(Of T), ByVal rh As MyObject(Of T)) As Boolean
            Return Not (lh = rh)
        End Operator

    End Class

    Public Class MyInteger
        Implements IComparable
        Implements ICloneable

        Public data As Integer

        Public Sub New()
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim tmp As New MyInteger
            tmp.data = data
            Return tmp
        End Function

        ''' <summary>
        ''' obj.Clone is cast to MyInteger, so an argument of another type raises an exception
        ''' instead of returning 1. Nothing returns 1, and any difference in data, larger or
        ''' smaller, also returns 1.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim i As Integer = 0
            If obj Is Nothing Then Return 1
            Dim t1 As MyInteger = Clone()
            Dim t2 As MyInteger = obj.Clone
            If Not t1.data.CompareTo(t2.data) = 0 Then i = i Or 1
            Return i
        End Function

        ''' <summary>
        ''' True only when CompareTo returned 0, so x.Equals(Nothing) is False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim t As Integer = CompareTo(obj)

            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overloads Shared Operator =(ByVal lh As MyInteger, ByVal rh As MyInteger) As Boolean
            Dim t As Integer = lh.CompareTo(rh)
            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Operator
        Public Overloads Shared Operator <>(ByVal lh As MyInteger, ByVal rh As MyInteger) As Boolean
            Return Not (lh = rh)
        End Operator
    End Class

    Public Class MyDouble
        Implements IComparable
        Implements ICloneable

        Public data As Double

        Public Sub New()
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim tmp As New MyDouble
            tmp.data = data
            Return tmp
        End Function

        ''' <summary>
        ''' Double.CompareTo treats NaN as equal to NaN and 0.0 as equal to -0.0. So two MyDouble
        ''' values holding NaN are Equal, and = is True for them, unlike the Double = operator.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim i As Integer = 0
            If obj Is Nothing Then Return 1
            Dim t1 As MyDouble = Clone()
            Dim t2 As MyDouble = obj.Clone
            If Not t1.data.CompareTo(t2.data) = 0 Then i = i Or 1
            Return i
        End Function

        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim t As Integer = CompareTo(obj)

            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' As with MyObject, an lh of Nothing raises NullReferenceException, while an rh of Nothing
        ''' gives False.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal lh As MyDouble, ByVal rh As MyDouble) As Boolean
            Dim t As Integer = lh.CompareTo(rh)
            If (t = 0) Then
                Return True
            Else
                Return False
            End If
        End Operator
        Public Overloads Shared Operator <>(ByVal lh As MyDouble, ByVal rh As MyDouble) As Boolean
            Return Not (lh = rh)
        End Operator
    End Class
End Namespace
