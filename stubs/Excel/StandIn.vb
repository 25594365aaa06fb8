' Stand-in for Microsoft Office (Excel object model): not the real product; only the members this project calls.
Namespace Microsoft.Office.Interop.Excel
End Namespace
