Module Modulos_UTF8
    '&amp;
    '&gt;
    '&lt;
    '&quot;
    '&apos;

    Public Function ANSI_To_UTF8(ByVal sAnsi As String) As String

        Dim sUTF8 As String

        ' & has to be escaped first; done after < and >, it would turn their &lt; and &gt; into
        ' &amp;lt; and &amp;gt;.
        Dim sAlias As String = Replace(sAnsi, "&", "&amp;")
        sAlias = Replace(sAlias, "<", "&lt;")
        sAlias = Replace(sAlias, ">", "&gt;")
        ' Output goes inside double-quoted XML attributes, so " becomes '.
        sAlias = Replace(sAlias, Chr(34), "'")
        '         EL VERDADERO SIMBOLO ---> "
        '         CONVIENE USAR '

        sUTF8 = sAlias


        Return sUTF8

    End Function

End Module
