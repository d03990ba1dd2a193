using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using SolbeLia.CustomWorks.ActivityService.Interfaces;
using SolbeLia.CustomWorks.Services;
using SolbeLia.Library.Application.Diagnostics.Logging;
using SolbeLia.Library.Common;
using ActivityExecutionContext = SolbeLia.CustomWorks.Services.ActivityExecutionContext;

namespace SolbeLia.CustomWorks.ActivityService
{
	/// <summary> An implementation of <see cref="IWorkflowActivityService" />. </summary>
	[ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
	public partial class WorkflowActivityService : IWorkflowActivityService, IDisposable
	{
		private async Task<ActivityResult> ExecuteActivityAsync(Guid sessionToken, Guid wfId, Guid transitionId, Guid actId, List<ActivityArgument> args)
		{
			try
			{
				// Looks up cached activities for this session, workflow, transition and activity;
				// a null or empty result falls through to creating a new cache below.
				IList<IActivityCache> cache = _activityCacheGroup.FindMatch(new ActivityIndex(sessionToken, wfId, transitionId, actId), Profiles);

				IActivityCache best = null;

				Profile currentProfile = null;

				bool found = false;

				if (cache != null && cache.Count > 0)
				{
					ProfileSet profs = Profiles;

					// Profiles are the outer loop, so the first profile in the set's order that
					// has a servicing cache wins, not the first cache in the list.
					foreach (Profile prof in profs.Values)
					{
						foreach (IActivityCache c in cache)
						{
							if (prof.Index == c.Index.Profile && c.CanService(new ActivityProfile(c.Index.Profile, prof)))
							{
								best = c;
								currentProfile = prof;
								found = true;

								// Leaves only the inner loop; the found flag is needed to stop the
								// outer loop as well.
								break;
							}
						}

						if (found)
						{
							break;
						}
					}
				}

				if (best == null)
				{
					_logger.Info(string.Format("Selected activity: {0} in workflow {1} ", actId.ToString("B"), wfId.ToString("B")));

					best = _activityCacheGroup.CreateActivityCache(new ActivityIndex(sessionToken, wfId, transitionId, actId), Profiles);

					// A freshly created cache runs with no profile, since none was matched to it.
					currentProfile = null;
				}

				// Get the predecessor
				IEnumerable<ActivityPredecessor> predecessors = best.Predecessors.Where(p => p.TransitionId == transitionId);

				if (predecessors != null && predecessors.Count() > 0)
				{
					// If the member is not null, we have a session id, otherwise, this call will fail.
					if (Member != null)
					{
						// Add the predecessor ensuring that we are on the same session.
						if (best.AddPredecessor(new ActivityData(predecessors.FirstOrDefault().PredecessorId, Member.SessionId)))
						{
							// Saves only when AddPredecessor reports a change, so a repeated
							// predecessor causes no write.
							_activityCacheGroup.SaveActivityCache(best);
						}
					}
				}

				// Process the activity
				return await best.ProcessAsync(Member?.Username, currentProfile, args).ConfigureAwait(false);
			}
			catch (Exception e)
			{
				// Every failure, including one thrown by ProcessAsync, is logged and turned into a
				// null result rather than sent to the caller.
				_logger.Error(string.Format("Exception caught : {0}", e.Message), e);
			}

			return null;
		}

		/// <summary> Begins executing the activity described by the context. </summary>
		/// <param name="ctx"> The ctx to act on. </param>
		/// <returns> An IAsyncResult. </returns>
		public IAsyncResult BeginExecute(IActivityExecutionContext ctx)
		{
			// Adapts the task to the Begin/End pattern; EndExecute reads the result from the
			// returned IAsyncResult.
			return ExecuteActivityAsync(ctx.SessionToken, ctx.ActivityIndex.WorkflowId, ctx.ActivityIndex.TransitionId, ctx.ActivityIndex.ActivityId, ctx.Arguments).ToAsync();
		}

		/// <summary> Ends an execution started with <see cref="BeginExecute" />. </summary>
		/// <param name="ctx"> The ctx to act on. </param>
		/// <returns> An ActivityResult. </returns>
		public ActivityResult EndExecute(IAsyncResult ctx)
		{
			return ctx.ToResult<ActivityResult>();
		}

		/// <param name="ctx"> The context. </param>
		/// <param name="args"> An array of ActivityArgument to process. </param>
		public async Task<ActivityResult> ExecuteAsync(IActivityExecutionContext ctx, List<ActivityArgument> args)
		{

			// Uses the passed args in place of ctx.Arguments, unlike BeginExecute.
			return await ExecuteActivityAsync(ctx.SessionToken, ctx.ActivityIndex.WorkflowId, ctx.ActivityIndex.TransitionId, ctx.ActivityIndex.ActivityId, args).ConfigureAwait(false);
		}
	}
}
