/*
 * Audit record holding the package id, project id and an array of reviewers, with two derived
 * records: one adds package items, the other an advised answer. Both derived classes inherit every
 * base field.
 */
using System;

namespace BRIRIBEX.Audit
{
    public class RemovePackageReviewers : ICalraLiaEntity
    {
        public Guid Id { get; set; }
        public Guid ProjectId { get; set; }
        public AdditionalReviewer[] Reviewers { get; set; }

    }

    public class RemoveAdditionalReviewer : RemovePackageReviewers, ICalraLiaEntity
    {
        public PackageItem[] PackageItems { get; set; }
    }

    public class RemoveAnswerAdvisors : RemovePackageReviewers, ICalraLiaEntity
    {
        public AdvisedAnswer Answer { get; set; }

    }
}
