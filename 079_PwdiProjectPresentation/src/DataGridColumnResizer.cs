using System;
using System.Windows.Controls;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Helper class for DataGrid to resize columns equally
	/// </summary>
	public class DataGridColumnResizer
	{
		/// <summary>
		/// The related grid
		/// </summary>
		private DataGrid _grid;

		/// <summary>
		///  Specifies whether the Grid columns have been initialized
		/// </summary>
		private bool initialized;
		
		/// <summary>
		///  Store the current width of the first column
		/// </summary>
		private double FirstColWidth;

		///  <summary>
		///  Store the current width of the second column
		///  </summary>
		private double SecondColWidth;
	
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="grid">The DataGrid.</param>
		public DataGridColumnResizer(DataGrid grid)
		{
			if (grid == null)
			{
				throw new ArgumentNullException("grid");
			}

			_grid = grid;
		}

		/// <summary>
		/// Resize
		/// </summary>
		private void Init()
		{
			_grid.Columns[0].MinWidth = _grid.Columns[0].ActualWidth;
			_grid.Columns[1].MinWidth = _grid.Columns[1].ActualWidth;

			this.FirstColWidth = _grid.Columns[0].MinWidth;
			this.SecondColWidth = _grid.Columns[1].MinWidth;

			_grid.Columns[0].Width = new DataGridLength(_grid.ActualWidth / 2);
			_grid.Columns[1].Width = new DataGridLength(_grid.ActualWidth / 2);
		}

		/// <summary>
		/// Resize data grid equals
		/// </summary>
		public void TwoColumnResize()
		{
			if (_grid == null || _grid.Columns.Count != 2)
				return;

			if (!initialized
				&& _grid.Columns[0].ActualWidth > _grid.Columns[0].MinWidth
				&& _grid.Columns[1].ActualWidth > _grid.Columns[1].MinWidth)
				
			{
				if (_grid.Columns[0].Width.IsAuto)
				{
					Init();
					initialized = true;
				}
			}

			if (!initialized)
				return;

			if (FirstColWidth == _grid.Columns[0].MinWidth
				&& this.SecondColWidth == _grid.Columns[1].MinWidth
				&& _grid.Columns[0].ActualWidth != _grid.Columns[0].MinWidth
				&& _grid.Columns[1].ActualWidth != _grid.Columns[1].MinWidth)
			{
				this.FirstColWidth = _grid.Columns[0].ActualWidth;
				this.SecondColWidth = _grid.Columns[1].ActualWidth;

				_grid.Columns[0].Width = _grid.Columns[0].ActualWidth;
				_grid.Columns[1].Width = _grid.Columns[1].ActualWidth;
			}

			if ((this.FirstColWidth + this.SecondColWidth) > (_grid.Columns[0].MinWidth + _grid.Columns[1].MinWidth)
				&& _grid.ActualWidth > (_grid.Columns[0].MinWidth + _grid.Columns[1].MinWidth))
			{
				this.SecondColWidth = _grid.ActualWidth - _grid.Columns[0].ActualWidth;
				this.FirstColWidth = _grid.Columns[0].ActualWidth;

				_grid.Columns[1].Width = this.SecondColWidth;
			}
		}
	}
}
