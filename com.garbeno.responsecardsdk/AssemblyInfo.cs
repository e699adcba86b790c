// Opens the SDK's internals (the receiver classes) to the test assembly.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CSharpTests")]
