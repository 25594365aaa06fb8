' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
Namespace Microsoft.Office.Interop.Word
End Namespace
