' Stand-in for the mshtml COM interop assembly, which no package serves: the three types that
' TBrowser declares its fields with, and nothing more (no line calls a member of them).
Namespace Global.mshtml
    Public Interface HTMLDocument
    End Interface

    Public Interface HTMLDocumentEvents2_Event
    End Interface

    Public Interface HTMLBody
    End Interface
End Namespace
