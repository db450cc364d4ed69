using System.Runtime.CompilerServices;

// The tests reach the internal key fetchers (their URLs) and barcode parsers.
[assembly: InternalsVisibleTo("CSTests")]
