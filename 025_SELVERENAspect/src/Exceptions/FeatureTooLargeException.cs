/*
 * Exception that carries the SpatialFeature it concerns, so a handler can inspect the feature
 * alongside the message.
 */
using System;
namespace SELVEREN.Aspect.Exceptions
{
    using Features;

    public class FeatureTooLargeException : Exception
    {
        public SpatialFeature Feature { get; set; }

        public FeatureTooLargeException(string message, SpatialFeature feature)
            : base(message)
        {
            Feature = feature;
        }
    }
}
