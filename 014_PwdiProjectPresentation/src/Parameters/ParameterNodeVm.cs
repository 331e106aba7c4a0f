using PwdiProjectPresentation.NodeViewModels;
using System.Windows;

namespace PwdiProjectPresentation.Parameters
{
   using System.Collections.ObjectModel;
   using System.Windows;

   using PwdiProjectPresentation.NodeViewModels;

   /// <summary>
   /// The parameter node vm.
   /// </summary>
   public class ParameterNodeVm : BaseTreeNodeVm
   {
      /// <summary>
      /// The param.
      /// </summary>
      protected ParameterBase _param;

      /// <summary>
      /// The Constructor .
      /// </summary>
      /// <param name="parent">The parent.</param>
      /// <param name="p">The p.</param>
      internal ParameterNodeVm(BaseTreeNodeVm parent, ParameterBase p)
         : base(parent, p)
      {
         this._param = p;
         this.ToolTip = p.Expression;
         this.FontWeight = FontWeights.SemiBold;
      }

      /// <summary>
      /// The children.
      /// </summary>
      public override ObservableCollection<BaseTreeNodeVm> Children => null;

      /// <summary>
      /// Gets the expression.
      /// </summary>
      public string Expression => this._param.Expression;
   }
}
