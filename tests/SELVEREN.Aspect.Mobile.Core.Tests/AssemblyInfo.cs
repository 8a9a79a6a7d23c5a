using Xunit;

// Projects and catalogs live in the program's shared folders, which listing tests read whole.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
