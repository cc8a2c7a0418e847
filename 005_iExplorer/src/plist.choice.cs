// The choice-identifier enums of the plist.xsd classes in plist.cs: each names the element a
// value of Item / Items was read from.

[System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema=false)]
public enum ItemChoiceType1 { array, data, date, dict, @false, integer, real, @string, @true }

[System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema=false)]
public enum ItemChoiceType { array, data, date, dict, @false, integer, real, @string, @true }

[System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema=false)]
public enum ItemsChoiceType { array, data, date, dict, @false, integer, real, @string, @true }
