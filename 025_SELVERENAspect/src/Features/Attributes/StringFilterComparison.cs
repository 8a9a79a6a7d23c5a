namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Specifies the way in which an <see cref="IStringFilter" /> compares strings.
    /// </summary>
    public enum StringFilterComparison
    {
        /// <summary>
        /// The members pair up as opposites: IsExactly and IsNot, Contains and DoesNotContain, and
        /// the two null-or-empty tests.
        /// </summary>
        IsExactly,
        Contains,
        DoesNotContain,
        IsNotNullOrEmpty,
        IsNullOrEmpty,
        IsNot,

        // Names the programs use; EndsWith matches the end of the value.
        Equals = IsExactly,
        NotEquals = IsNot,
        IsEmpty = IsNullOrEmpty,
        IsNotEmpty = IsNotNullOrEmpty,
        EndsWith = 6,
    }
}
