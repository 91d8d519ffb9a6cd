' The test project reaches the Friend members of the parsers and the record layout.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("ZenneRo.Tests")>
