' Borrowed by dx2 (owner dx1) until dx1's versions land: stands in for DevExpress Utils FormatInfo, AppearanceObject and DefaultBoolean.
Namespace DevExpress.Utils





    ' A format kind and string; GetDisplayText applies the string to a value ("C2" or "{0:C2}").






End Namespace
