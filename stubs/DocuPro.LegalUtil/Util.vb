' Stand-in for the maker's legal-description library (DocuPro.LegalUtil), which can't be had
' here. ConvertLegals creates a Util and calls nothing on it.

''' <summary>
''' Created by ConvertLegals; it has no members.
''' </summary>
Public Class Util
End Class
