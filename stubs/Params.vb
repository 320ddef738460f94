' Stand-in for the host's params library (SAFParamsTypeLib): a named tree of values. Keys compare
' ignoring case; the children keep the order they were added in.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits System.Collections.IEnumerable
        Function Exists(ByVal name As String) As Boolean
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mChildren As New List(Of SAFParams)

        Public Property Name As String = ""
        Public Property Value As Object

        ''' <summary>The child called name; Nothing when it is missing, unless create is set.</summary>
        Public Function Child(ByVal name As String, Optional ByVal create As Boolean = False) As SAFParams
            Dim found = mChildren.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing AndAlso create Then
                found = New SAFParams With {.Name = name}
                mChildren.Add(found)
            End If
            Return found
        End Function

        Public ReadOnly Property Children As IList(Of SAFParams)
            Get
                Return mChildren
            End Get
        End Property

        Public Function Exists(ByVal name As String) As Boolean Implements ISAFParams.Exists
            Return Child(name) IsNot Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mChildren.GetEnumerator()
        End Function
    End Class
End Namespace
