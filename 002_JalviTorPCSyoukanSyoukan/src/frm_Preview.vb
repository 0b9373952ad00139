''' <summary>
''' Holds no code; the designer part creates SaveFileDialog1 and opens the form maximised.
''' </summary>
Friend Class frm_Preview

End Class
