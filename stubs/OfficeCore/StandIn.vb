' Stand-in for Microsoft Office (Office shared library, Microsoft.Office.Core): not the real product; only the members this project calls.
Namespace Microsoft.Office.Core
End Namespace
