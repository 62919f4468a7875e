Imports System.Runtime.CompilerServices

Namespace Utility
    Public Module ArrayEx

        ''' <summary>
        ''' Count items of Source from Offset on, as a new array.
        ''' </summary>
        <Extension()>
        Public Function GetSubset(Of T)(ByVal Source() As T, ByVal Offset As Integer, ByVal Count As Integer) As T()
            Dim Result(Count - 1) As T
            Array.Copy(Source, Offset, Result, 0, Count)
            Return Result
        End Function

        ''' <summary>
        ''' A copy of Source; Nothing stays Nothing.
        ''' </summary>
        <Extension()>
        Public Function Clone(Of T)(ByVal Source() As T) As T()
            If Source Is Nothing Then Return Nothing
            Return CType(Source.Clone(), T())
        End Function

        ''' <summary>
        ''' Head followed by the items of Tail.
        ''' </summary>
        Public Function Concat(Of T)(ByVal Head As T, ByVal Tail() As T) As T()
            Dim Result(Tail.Length) As T
            Result(0) = Head
            Tail.CopyTo(Result, 1)
            Return Result
        End Function

        ''' <summary>
        ''' The first FirstCount items of First followed by the first SecondCount items of Second.
        ''' </summary>
        <Extension()>
        Public Function Concat(Of T)(ByVal First() As T, ByVal FirstCount As Integer, ByVal Second() As T, ByVal SecondCount As Integer) As T()
            Dim Result(FirstCount + SecondCount - 1) As T
            Array.Copy(First, 0, Result, 0, FirstCount)
            Array.Copy(Second, 0, Result, FirstCount, SecondCount)
            Return Result
        End Function

        ''' <summary>
        ''' The items as text, each with Format (by default upper-case hex, two digits a byte of the
        ''' item), joined by Separator.
        ''' </summary>
        <Extension()>
        Public Function AsString(Of T As IFormattable)(ByVal Source() As T, ByVal Separator As String, ByVal Format As String) As String
            If String.IsNullOrEmpty(Format) Then Format = "X" & (2 * Runtime.InteropServices.Marshal.SizeOf(GetType(T)))
            Return String.Join(Separator, Source.Select(Function(Item) Item.ToString(Format, Nothing)))
        End Function

    End Module
End Namespace
