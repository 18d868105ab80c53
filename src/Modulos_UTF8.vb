Module Modulos_UTF8
    '&amp;
    '&gt;
    '&lt;
    '&quot;
    '&apos;

    Public Function ANSI_To_UTF8(ByVal sAnsi As String) As String

        ' & has to be escaped first; done after < and >, it would turn their &lt; and &gt; into
        ' &amp;lt; and &amp;gt;.
        Dim sUTF8 As String = Replace(sAnsi, "&", "&amp;")
        sUTF8 = Replace(sUTF8, "<", "&lt;")
        sUTF8 = Replace(sUTF8, ">", "&gt;")
        ' Output goes inside double-quoted XML attributes, so " becomes '.
        sUTF8 = Replace(sUTF8, Chr(34), "'")
        '         EL VERDADERO SIMBOLO ---> "
        '         CONVIENE USAR '

        Return sUTF8

    End Function

End Module
