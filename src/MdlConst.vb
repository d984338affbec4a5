''' <summary>
''' Shared table name constants for KSeF documents, their third subjects, KSeF tasks and
''' document-task links.
''' </summary>
Module MdlConst

    Public Const TB_DOKUMENTY_KSEF As String = "tbDokumentyKsef"
    Public Const TB_DOKUMENTY_KSEF_THIRD_SUBJECTS As String = "tbDokumentyKsefThirdSubjects"
    Public Const TB_ZADANIA_KSEF As String = "tbZadaniaKsef"
    Public Const TB_DOKUMENTY_ZADANIA_KSEF As String = "tbDokumentyZadaniaKsef"

End Module
