namespace PayrollApp
{
	using DataDynamics.ActiveReports;
	using DataDynamics.ActiveReports.Document;
	
	public class SyveDor : DataDynamics.ActiveReports.ActiveReport
	{
		public SyveDor()
		{
			InitializeReport();
		}
		#region ActiveReport Designer generated code
		private void InitializeReport() {
			// The layout comes from the embedded SyveDor.rpx resource, so renaming it breaks
			// loading.
			this.LoadLayout(this.GetType(), "SyveDor.rpx");
		}
		#endregion
	}
}
