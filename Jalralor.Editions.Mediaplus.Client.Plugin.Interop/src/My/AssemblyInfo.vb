' The second manager (InteropMulti) runs the same diagnostics, trusted-site check and download window as this one.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Jalralor.Editions.Mediaplus.Client.Plugin.InteropMulti")>
