' Stand-in for the VB6 compatibility library's Support module (Microsoft.VisualBasic.Compatibility),
' which is not to be had here: the item data of a ListBox. Each item with data is held in a
' wrapper that shows as the item, so the data stays with its item when others come or go.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Private Class ItemWithData
            Public Item As Object
            Public Data As Integer

            Public Overrides Function ToString() As String
                Return Item.ToString()
            End Function
        End Class

        Public Sub SetItemData(ByVal LB As ListBox, ByVal Index As Integer, ByVal Data As Integer)
            Dim I As ItemWithData = TryCast(LB.Items(Index), ItemWithData)
            If I Is Nothing Then
                LB.Items(Index) = New ItemWithData With {.Item = LB.Items(Index), .Data = Data}
            Else
                I.Data = Data
            End If
        End Sub

        Public Function GetItemData(ByVal LB As ListBox, ByVal Index As Integer) As Integer
            Dim I As ItemWithData = TryCast(LB.Items(Index), ItemWithData)
            If I Is Nothing Then Return 0
            Return I.Data
        End Function

    End Module

End Namespace
