''' <summary>
''' Each value's tens digit groups related members, e.g. Files_Container is 21 and Files_Item is 22;
''' explicit values keep stored numbers stable.
''' </summary>
<CLSCompliant(True)>
Public Enum EEmailTemplate
  Download = 11
  Files_Container = 21
  Files_Item = 22
  AudioAndManuals_Container = 31
  Item_Audio = 32
  Item_Manual = 33
  Product_Info_ConferenceSet = 41
  Product_Info_Audio = 42
  Product_Info_Manual = 43
  Payment_Reminder1 = 51
  Payment_Reminder2 = 52
  Payment_Reminder3 = 53
  Product_Image = 61
  Product_Thumb = 62
  Product_Tiny = 63
End Enum
