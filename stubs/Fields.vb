' Stand-in for the host's field descriptions (ISAFFields, ISAFField, ISAFProperty): the layout a
' business class gives its generic data object in InitFields.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.Host

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New HashSet(Of ISAFFieldAttributeEnum)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return mAttributes.Contains(index)
            End Get
            Set(ByVal value As Object)
                If CBool(value) Then mAttributes.Add(index) Else mAttributes.Remove(index)
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        ''' <summary>A link field holds the linked object and has no column.</summary>
        Public ReadOnly Property IsLink As Boolean
            Get
                Return FType = SAFDataType.SAFObject
            End Get
        End Property
    End Class

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of SAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public Function NewField() As ISAFField Implements ISAFFields.NewField
            Return New SAFField()
        End Function

        Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            mList.Add(DirectCast(field, SAFField))
        End Sub

        ''' <summary>The field of that name, ignoring case; Nothing when there is none.</summary>
        Public Function Item(ByVal name As String) As SAFField
            Return mList.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The fields with a column.</summary>
        Public Function Stored() As List(Of SAFField)
            Return mList.FindAll(Function(f) Not f.IsLink)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class
End Namespace
