/*
 * Client extensions that run a server-side operation in the background and wait for its result.
 * StartAsyncOperation wraps the caller's request in an AsyncOperationRequest, creates it on the
 * server and returns the new Id. GetAsyncOperationResponse reads back the wrapper's State and the
 * chosen request fields. EndAsyncOperationAsync repeats that read on a growing interval until the
 * process completes, is cancelled or runs too long. AsyncOperationExecuteAsync chains start, an
 * initial delay and end into one call.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes.Utilities;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using WSGSharp;

namespace BTSTypes
{
  internal static class AsynchronousClientExtensions
  {
    /// <summary>
    /// Server-side wrapper that carries the request being run and the background State the loop
    /// reads.
    /// </summary>
    internal class AsyncOperationRequest<T>
      where T : IOperationRequest
    {
      public Guid? Id { get; set; }
      public BackgroundProcessState State { get; set; }

      [RelatedClass("AsyncOp_OpReq", null, Direction.Forward, true)]
      public T OperationRequest { get; set; }
    }

    /// <summary>
    /// Upper limit on how long EndAsyncOperationAsync keeps polling before it gives up and returns
    /// default(T).
    /// </summary>
    private static readonly TimeSpan s_MaxEndAsyncOperationRunningTime
      = TimeSpan.FromHours(18);

    /// <summary>
    /// Floor on each polling delay, so a caller function returning zero or very small intervals
    /// still waits at least 100 ms between reads.
    /// </summary>
    private static readonly TimeSpan s_MinimalPollingInterval
      = TimeSpan.FromMilliseconds(100);

    private static readonly TimeSpan s_InitialPollingInterval
      = TimeSpan.FromMilliseconds(500);

    /// <summary>
    /// Result of a single status read: Completed is true only after a successful Done state.
    /// </summary>
    public class AsyncOperationResponse<T>
    {
      public bool Completed { get; set; }
      public T OperationRequest { get; set; }
    }

    public static Guid StartAsyncOperation<T>(this Client client,
      string repositoryId, T input,
      Expression<Func<T, object>> inExpression,
      string authenticationToken = null)
      where T : IOperationRequest
    {
      // The input is placed inside the wrapper so that creating the wrapper also sends the request
      // fields chosen by inExpression.
      var process = new AsyncOperationRequest<T> { OperationRequest = input };

      var inBuilder = client.CreateExpressionBuilder<AsyncOperationRequest<T>>();
      inBuilder.Add(process, input, x => x.OperationRequest, inExpression);

      // Nullable Value throws if the create result comes back without an Id.
      var id = client
        .Create(inBuilder, x => x.Id, repositoryId, authenticationToken, true)
        .Id.Value;

      return id;
    }

    /// <summary>
    /// Same as the overload above with a null repository id.
    /// </summary>
    public static Guid StartAsyncOperation<T>(this Client client,
      T input, Expression<Func<T, object>> inExpression,
      string authenticationToken = null)
      where T : IOperationRequest
    {
      return client.StartAsyncOperation<T>(null, input, inExpression,
        authenticationToken);
    }

    public static Guid StartAsyncOperation<T>(this Client client,
      string repositoryId, T input,
      IExpressionBuilder<T> inExpressionBuilder,
      string authenticationToken = null)
      where T : IOperationRequest
    {
      var process = new AsyncOperationRequest<T> { OperationRequest = input };

      var inBuilder = client.CreateExpressionBuilder<AsyncOperationRequest<T>>();
      // Same as the expression overload, except the request fields are taken from a ready-made
      // builder.
      inBuilder.Add(process, x => x.OperationRequest, inExpressionBuilder);

      var id = client
        .Create(inBuilder, x => x.Id, repositoryId, authenticationToken, true)
        .Id.Value;

      return id;
    }

    public static Guid StartAsyncOperation<T>(this Client client,
      T input, IExpressionBuilder<T> inExpressionBuilder,
      string authenticationToken = null)
      where T : IOperationRequest
    {
      return client.StartAsyncOperation(null, input, inExpressionBuilder,
        authenticationToken);
    }


    public static AsyncOperationResponse<T> GetAsyncOperationResponse<T>(
      this Client client, string repositoryId, Guid processId,
      Expression<Func<T, object>> outExpression,
      string authenticationToken)
      where T : IOperationRequest
    {
      // Path from the wrapper to its nested request; combined with outExpression it selects the
      // request fields to read back.
      var inExpression = (Expression<Func< AsyncOperationRequest<T>, T>>)(x => x.OperationRequest);
      var outExpressionBuilder = client.CreateExpressionBuilder<AsyncOperationRequest<T>>();
      var process = new AsyncOperationRequest<T>();
      // State is always requested, since the completion check below depends on it.
      outExpressionBuilder.Add(process, x => x.State);
      outExpressionBuilder.Add(process,
        ExpressionUtils.Combine(inExpression, outExpression, useTarget: true));

      var response = client.Get(processId.ToString(), outExpressionBuilder,
        repositoryId, authenticationToken);

      var asyncOperationResponse = new AsyncOperationResponse<T>
      {
        OperationRequest = response.OperationRequest
      };

      // Initial or InProgress is tested first, so those flags mean not yet done whatever else is
      // set. Done with Success marks completion; Done without Success or a Canceled state throws
      // Exception, and any other state throws NotSupportedException.
      if (response.State.HasFlag(BackgroundProcessState.Initial)
        || response.State.HasFlag(BackgroundProcessState.InProgress))
      {
        asyncOperationResponse.Completed = false;
      }
      else if (response.State.HasFlag(BackgroundProcessState.Done))
      {
        if (response.State.HasFlag(BackgroundProcessState.Success))
        {
          asyncOperationResponse.Completed = true;
        }
        else
        {
          throw new Exception("Process has failed. ");
        }
      }
      else if (response.State.HasFlag(BackgroundProcessState.Canceled))
      {
        throw new Exception("Process was canceled. ");
      }
      else
      {
        throw new NotSupportedException("Process state is not supported. ");
      }

      return asyncOperationResponse;
    }

    public static AsyncOperationResponse<T> GetAsyncOperationResponse<T>(
      this Client client, Guid processId,
      Expression<Func<T, object>> outExpression,
      string authenticationToken)
      where T : IOperationRequest
    {
      return client.GetAsyncOperationResponse(null, processId, outExpression,
          authenticationToken);
    }

    public static async Task<T> EndAsyncOperationAsync<T>(this Client client,
      string repositoryId, Guid processId,
      Expression<Func<T, object>> outExpression,
      string authenticationToken = null,
      Func<uint, TimeSpan> getPollingIntervalFunc = null,
      CancellationToken cancellationToken = default(CancellationToken))
      where T : IOperationRequest
    {
      var watch = new Stopwatch();

      // Returns control to the caller before the synchronous client calls in the loop start.
      await Task.Yield();

      getPollingIntervalFunc = getPollingIntervalFunc ?? (i => GetPollingInterval(i));
      watch.Start();
      AsyncOperationResponse<T> response = null;

      // The counter starts at 1 and feeds the interval function, and the loop also stops once
      // cancellation is requested or 18 hours have passed.
      for (uint i = 1;
        !cancellationToken.IsCancellationRequested && watch.Elapsed < s_MaxEndAsyncOperationRunningTime;
        ++i)
      {
        // The delay starts before the status read, so the time the read takes counts toward the
        // interval. Each delay is the larger of the computed interval and 100 ms.
        var timeout = Task.Delay(new[]
        {
          getPollingIntervalFunc(i),
          s_MinimalPollingInterval
        }.Max(), cancellationToken);

        response = client.GetAsyncOperationResponse(repositoryId,
          processId, outExpression, authenticationToken);

        if (response.Completed)
        {
          break;
        }

        // Cleared so that a loop ending by timeout or cancellation returns default(T), not a
        // partial, unfinished response.
        response = null;
        // If the token is cancelled during this wait, awaiting the delay throws
        // TaskCanceledException instead of ending the loop normally.
        await timeout.ConfigureAwait(false);
      }

      return response != null ? response.OperationRequest : default(T);
    }

    /// <summary>
    /// Grows with the square root of the iteration: 1 gives 500 ms, 4 gives 1000 ms, 9 gives 1500
    /// ms. Iteration 0 also gives the 500 ms base.
    /// </summary>
    private static TimeSpan GetPollingInterval(uint iteration)
    {
      return iteration != 0
        ? new TimeSpan(Convert.ToInt64(
            s_InitialPollingInterval.Ticks * Math.Sqrt(iteration)))
        : s_InitialPollingInterval;
    }

    public static async Task<TOut> AsyncOperationExecuteAsync<T, TOut>(
      this Client client, string repositoryId,
      T input, Expression<Func<T, object>> inExpression,
      Expression<Func<T, TOut>> outExpression,
      string authenticationToken = null,
      Func<uint, TimeSpan> getPollingIntervalFunc = null,
      CancellationToken cancellationToken = default(CancellationToken))
      where T : IOperationRequest
    {
      await Task.Yield();

      getPollingIntervalFunc = getPollingIntervalFunc ?? (i => GetPollingInterval(i));
      var processId = client.StartAsyncOperation(repositoryId,
        input, inExpression, authenticationToken);
      // Interval 0 is used once as the wait between starting the process and the first status
      // read.
      await Task.Delay(getPollingIntervalFunc(0), cancellationToken)
        .ConfigureAwait(false);
      // The typed selector is rebuilt as a lambda that returns object, because
      // EndAsyncOperationAsync and the builder take that form. The Convert node boxes value-type
      // results.
      var outExp = Expression.Lambda<Func<T, object>>(
        Expression.Convert(outExpression.Body, typeof(object)),
        outExpression.Parameters);
      var response = await client.EndAsyncOperationAsync(repositoryId,
        processId, outExp, authenticationToken,
        getPollingIntervalFunc, cancellationToken)
        .ConfigureAwait(false);

      // The original typed selector is compiled and run on the returned request to pull out the
      // TOut value.
      return outExpression.Compile()(response);
    }

    public static async Task<T> AsyncOperationExecuteAsync<T>(
      this Client client, string repositoryId,
      T input, Expression<Func<T, object>> inExpression,
      string authenticationToken = null,
      Func<uint, TimeSpan> getPollingIntervalFunc = null,
      CancellationToken cancellationToken = default(CancellationToken))
      where T : IOperationRequest
    {
      // The identity selector x => x returns the whole completed request.
      return await client.AsyncOperationExecuteAsync(repositoryId, input,
        inExpression, x => x, authenticationToken, getPollingIntervalFunc,
        cancellationToken)
        .ConfigureAwait(false);
    }
  }
}
