using System.Runtime.CompilerServices;

// 018 (aldeVio) builds SG shape records for its relation operators.
[assembly: InternalsVisibleTo("aldeVio")]
