''' <summary>
''' Numbers three languages from 1, with zero named Null.
''' </summary>
<CLSCompliant(True)> Public Enum ELanguage
  Null = 0
  English = 1
  Chinese_Simplified = 2
  Chinese_Traditional = 3
End Enum
