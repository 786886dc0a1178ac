' The test project and the sample setup (stubs/SampleSetup) reach the Friend modules (ModXML, ...) of the portal.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GALVENO.Archive.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SampleSetup")>
