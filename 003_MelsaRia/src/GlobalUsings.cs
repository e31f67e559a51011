// The Icl code names helpers that live in 032's MelsaRia.Internal (the fuller copies): their
// extension methods, and axFile/Benchmark (033's MelsaRia.Tools copies lack
// CopyFileAndRenameWithRetry).
global using MelsaRia.Internal.Extensions;
global using axFile = MelsaRia.Internal.axFile;
global using Benchmark = MelsaRia.Internal.Benchmark;
