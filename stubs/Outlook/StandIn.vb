' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
Namespace Microsoft.Office.Interop.Outlook
End Namespace
