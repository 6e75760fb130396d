using Xunit;

// The services share process-wide state (Messenger.Default, SimpleIoc.Default, SimpleCRUD's
// dialect), so the test classes run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
