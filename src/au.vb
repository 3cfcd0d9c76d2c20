' Stand-in for the plug-in's hidden strings, whose real getters hide their texts from a reader.
' These placeholders decode nothing and hold none of those texts.
Friend Module au
    Friend Class aw
        ' The object type names that users type as argument 2 of l+SelectDrawingObjects.
        Public Const Layout_Objects As String = "Layout_Objects"
        Public Const Layout_Names As String = "Layout_Names"
        Public Const Block_Objects As String = "Block_Objects"
        Public Const Block_Names As String = "Block_Names"
        Public Const Layer_Names As String = "Layer_Names"
        Public Const Linetype_Names As String = "Linetype_Names"

        Private Shared ReadOnly RunKey As String = Guid.NewGuid().ToString()

        ' The empty value.
        Public Shared Function c() As String
            Return String.Empty
        End Function

        ' A key made at random once per run: only the plug-in's own Activate calls pass it on.
        Public Shared Function z() As String
            Return RunKey
        End Function

        Public Shared Function aa() As String
            Return "aa"
        End Function

        Public Shared Function aB() As String
            Return "aB"
        End Function
    End Class
End Module
