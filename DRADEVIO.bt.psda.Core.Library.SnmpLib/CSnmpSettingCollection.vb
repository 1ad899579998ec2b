''' <summary>
''' Typed list of CSnmpSetting objects that forwards each operation to CollectionBase's inner list.
''' </summary>
Public Class CSnmpSettingCollection : Inherits System.Collections.CollectionBase
    Public Sub New()
        MyBase.New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As CSnmpSetting
        Get
            Return CType(MyBase.List(index), CSnmpSetting)
        End Get
        Set(ByVal value As CSnmpSetting)
            ' An index outside 0 to Count-1 throws ArgumentOutOfRangeException from the inner
            ' list.
            MyBase.List(index) = value
        End Set
    End Property

    Public Function Add(ByVal value As CSnmpSetting) As Integer
        Return (MyBase.List.Add(value))
    End Function

    Public Function IndexOf(ByVal value As CSnmpSetting) As Integer
        ' Matches by reference because CSnmpSetting does not override Equals, and returns -1 when
        ' the item is absent.
        Return (MyBase.List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As CSnmpSetting)
        MyBase.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As CSnmpSetting)
        ' CollectionBase throws ArgumentException when value is not in the list.
        MyBase.List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As CSnmpSetting) As Boolean
        Return (MyBase.List.Contains(value))
    End Function

End Class
