' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
Namespace Microsoft.Office.Interop.PowerPoint
End Namespace
