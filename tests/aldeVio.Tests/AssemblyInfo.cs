using Xunit;

// The test classes run one after another: run side by side, their first calls into the engine's
// code on several threads at once now and then crash Debian's Mono (6.8) with a SIGSEGV.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
