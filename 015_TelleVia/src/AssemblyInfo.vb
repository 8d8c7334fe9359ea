' Lets the shared test project reach TelleVia's Friend classes (XMLProcessor, UDFParsing).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Enterprise.Tests")>
