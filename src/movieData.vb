Partial Class mainForm

    Partial Private Structure movieData
        ''' <summary>
        ''' A failed date parse leaves releaseDate at the default date, because TryParse writes its
        ''' out value either way. A failed duration parse is set to TimeSpan.MinValue, so it differs
        ''' from a real zero length.
        ''' </summary>
        Public Sub New(ByVal i As Integer, ByVal t As String, ByVal a As String, ByVal d As String, _
                       ByVal g As String, ByVal r As String, ByVal rt As String, ByVal f() As Boolean)
            Me.ID = i
            Me.title = t
            Me.actors = a
            Me.desc = d
            Me.genre = g
            Date.TryParse(r, Me.releaseDate)
            If Not TimeSpan.TryParse(rt, Me.duration) Then Me.duration = [TimeSpan].MinValue
            Me.flags = f
        End Sub
    End Structure

End Class
