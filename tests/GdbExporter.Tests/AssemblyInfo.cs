using Xunit;

// The test classes run one after another: run side by side, their first calls into the exporter's
// code on two threads at once once left Debian's Mono (6.8) unable to read a method's body
// ("Method has zero rva") for the rest of the run.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
