' Stand-in for Microsoft Office (Access object model): not the real product; only the members this project calls.
Namespace Microsoft.Office.Interop.Access
End Namespace
Namespace Microsoft.Office.Interop.Access.Dao
End Namespace
