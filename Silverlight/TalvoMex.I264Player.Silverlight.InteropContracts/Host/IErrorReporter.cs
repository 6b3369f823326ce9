/*
 * Host-side sink that takes one error message string to report.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
	public interface IErrorReporter
    {
        /// <summary>
        /// 报告一个错误信息
        /// </summary>
		void ReportError(string message);
	}
}
