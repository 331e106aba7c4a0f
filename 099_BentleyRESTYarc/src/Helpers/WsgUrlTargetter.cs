/*
 * Assembles the full request URL for one WSG call from the repository context and a set of
 * targeting options. Callers set the public properties and then call Generate. Generate first
 * appends the path segments: version, repository, schema, class, optional id, poly marker, count
 * and related class. It then adds query parameters in a fixed order: filter and orderby, extended
 * filters, top, skip and select. GetQuestionMarkIfNeeded decides whether a query string starts at
 * all, and a running separator variable joins each later parameter with an ampersand.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Exceptions;

namespace Bentley.REST.Yarc.Helpers
{
    internal class WsgUrlTargetter
    {
        public string TargetSchema { get; set; } = string.Empty;

        public string TargetEntityName { get; set; } = string.Empty;

        public string TargetEntityId { get; set; } = string.Empty;

        public int ODataSkip { get; set; }

        public bool DoCount { get; set; }

        public bool AsPolymorphic { get; set; }

        // In the event we are targeting a related entities under this instance, this can also be set.
        public string RelatedEntityName { get; set; } = string.Empty;

        public string RelatedEntityId { get; set; } = string.Empty;

        public string ODataOrderBy { get; set; } = string.Empty;

        public string ODataFilter { get; set; } = string.Empty;

        /// <summary>
        /// A value of -1 means no $top is emitted; ODataSkip uses 0 the same way.
        /// </summary>
        public int ODataTop { get; set; } = -1;

        // This is used as filters that Bentley Connect supports on top of the WSG 2.0 API
        public List<Tuple<string, string>> ExtendedDataFilters { get; set; } = new List<Tuple<string, string>>();

        // This is the $select header builder, this should be generated. In the event it is left empty, it will be ignored.
        public string TargetSelectGroup { get; set; } = string.Empty;

        /// <summary>
        /// Each entry is a ready-made select fragment, such as one built for a related class,
        /// appended after the main select group.
        /// </summary>
        public List<string> AlsoSelect { get; set; } = new List<string>();

        private WsgRepositoryContext m_context;

        public WsgUrlTargetter(WsgRepositoryContext context)
        {
            m_context = context;
        }

        public string Generate()
        {
            // Trimming slashes gives a single separator whether or not the base URI ends in a
            // slash. For base B, version v, repository R, schema S and class E, this yields
            // B/v/Repositories/R/S/E.
            var url = m_context.RepositoryUri.AbsoluteUri.Trim('/') + "/" + m_context.ServiceVersion
                    + "/Repositories/" + m_context.RepositoryIdentifier
                    + "/" + TargetSchema + "/" + TargetEntityName;

            if (!string.IsNullOrEmpty(TargetEntityId))
            {
                url += "/" + TargetEntityId;
            }

            if (AsPolymorphic)
            {
                url += "!poly";
            }

            if (DoCount)
            {
                url += "/$count";
            }

            // Stays empty until the first query parameter is written, so the first parameter
            // follows the question mark directly and each later one gets a leading ampersand.
            var additionalArguments = string.Empty;

            if (!string.IsNullOrEmpty(RelatedEntityName))
            {
                url += "/" + RelatedEntityName;
            }

            url += GetQuestionMarkIfNeeded();

            if (!string.IsNullOrEmpty(RelatedEntityName) && !string.IsNullOrEmpty(RelatedEntityId))
            {
                // With related class C and related id 7, the path ends in /C? followed by
                // $filter=$id+eq+'7'.
                url += "$filter=$id+eq+'" + RelatedEntityId + "'";
                url += (string.IsNullOrEmpty(ODataFilter)) ? "" : " and " + ODataFilter;
                url += (string.IsNullOrEmpty(ODataOrderBy)) ? "" : " and " + ODataOrderBy;

                additionalArguments = "&";

                // The check runs after the filter has been built, so combining a related id with
                // count or polymorphic targeting always throws.
                if (DoCount || AsPolymorphic)
                {
                    throw new NotImplementedException("Have not implemented this for related instances yet");
                }
            }
            else if (!string.IsNullOrEmpty(ODataFilter) || !string.IsNullOrEmpty(ODataOrderBy))
            {
                if (!string.IsNullOrEmpty(ODataFilter))
                {
                    url += additionalArguments + "$filter=" + ODataFilter;
                    additionalArguments = "&";
                }
                if (!string.IsNullOrEmpty(ODataOrderBy))
                {
                    url += additionalArguments + "$orderby=" + ODataOrderBy;
                    additionalArguments = "&";
                }
            }

            var extendedFilters = AggregateExtendedDataFilters();

            if (!string.IsNullOrEmpty(extendedFilters))
            {
                url += additionalArguments + extendedFilters;
                additionalArguments = "&";
            }

            // Yarc only supports the following OData options
            if (ODataTop != -1)
            {
                // With only ODataTop 10 and ODataSkip 20 set, the query becomes ?$top=10&$skip=20.
                url += $"{additionalArguments}$top={ODataTop}";
                additionalArguments = "&";
            }
            if (ODataSkip != 0)
            {
                url += $"{additionalArguments}$skip={ODataSkip}";
                additionalArguments = "&";
            }

            // We need to stitch in the properties to select
            var selectSuperGroup = "$select=";

            if (!string.IsNullOrEmpty(TargetSelectGroup))
            {
                selectSuperGroup += TargetSelectGroup;
            }

            if (AlsoSelect.Any())
            {
                selectSuperGroup = GenerateSelectAlsoRelated(string.IsNullOrEmpty(TargetSelectGroup), selectSuperGroup);
            }

            // The select parameter is emitted only when there is something to select, so a bare
            // $select= is never written.
            if (!string.IsNullOrEmpty(TargetSelectGroup) || AlsoSelect.Any())
            {
                url += additionalArguments + selectSuperGroup;
            }

            return url;
        }

        /// <summary>
        /// Returns a question mark when any option that later adds a query parameter is set, so the
        /// path and the query are separated exactly once.
        /// </summary>
        private string GetQuestionMarkIfNeeded()
        {
            if (!string.IsNullOrEmpty(RelatedEntityId))
            {
                return "?";
            }

            if (AlsoSelect.Any())
            {
                return "?";
            }

            if (!string.IsNullOrEmpty(TargetSelectGroup))
            {
                return "?";
            }
            
            if (ExtendedDataFilters.Any())
            {
                return "?";
            }

            if (!string.IsNullOrEmpty(ODataFilter))
            {
                return "?";
            }

            if (!string.IsNullOrEmpty(ODataOrderBy))
            {
                return "?";
            }

            if (ODataTop != -1)
            {
                return "?";
            }

            if (ODataSkip != 0)
            {
                return "?";
            }

            return string.Empty;
        }

        private string AggregateExtendedDataFilters()
        {
            var filter = string.Empty;
            foreach (var tuple in ExtendedDataFilters)
            {
                // The pairs (a,1) and (b,2) become a=1&b=2 once the trailing ampersand is trimmed.
                filter += tuple.Item1 + "=" + tuple.Item2 + "&";
            }
            return filter.Trim('&');
        }

        private string GenerateSelectAlsoRelated(bool selectAll, string currentSelect)
        {
            var select = currentSelect;

            if (selectAll)
            {
                // With no explicit select group, the wildcard keeps all properties of the main
                // class alongside the related selections, giving for example $select=*,X.
                select += "*";
            }

            select += ",";

            foreach (var also in AlsoSelect)
            {
                select += also + ",";
            }

            select = select.Trim(',');

            return select;
        }
    }
}
