' The test project reaches the Friend modules (ModXML, ...) of the portal.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GALVENO.Archive.Tests")>
