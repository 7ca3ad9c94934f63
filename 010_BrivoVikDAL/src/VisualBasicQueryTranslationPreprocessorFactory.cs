/*
 * Lets EF Core build a VisualBasicQueryTranslationPreprocessor instead of the base preprocessor.
 * The constructor keeps both dependency objects it receives, and Create passes them to a new
 * Visual Basic preprocessor together with each query's compilation context.
 */
using Microsoft.EntityFrameworkCore.Query;
using Microsoft.EntityFrameworkCore.Query.Internal;

namespace BrivoVik.DAL
{
    /// <summary>
    /// Creates VisualBasicQueryTranslationPreprocessor for a context whose queries are written in Visual Basic
    /// (optionsBuilder.ReplaceService of IQueryTranslationPreprocessorFactory).
    /// </summary>
    public class VisualBasicQueryTranslationPreprocessorFactory : RelationalQueryTranslationPreprocessorFactory
    {
        /// <summary>
        /// Held so that Create can pass the same dependencies on to every preprocessor it builds.
        /// </summary>
        private readonly QueryTranslationPreprocessorDependencies myDependencies;
        private readonly RelationalQueryTranslationPreprocessorDependencies myRelationalDependencies;

        public VisualBasicQueryTranslationPreprocessorFactory(QueryTranslationPreprocessorDependencies dependencies, RelationalQueryTranslationPreprocessorDependencies relationalDependencies)
            : base(dependencies, relationalDependencies)
        {
            myDependencies = dependencies;
            myRelationalDependencies = relationalDependencies;
        }

        public override QueryTranslationPreprocessor Create(QueryCompilationContext queryCompilationContext)
        {
            return new VisualBasicQueryTranslationPreprocessor(myDependencies, myRelationalDependencies, queryCompilationContext);
        }
    }
}
