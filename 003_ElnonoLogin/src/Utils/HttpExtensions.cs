using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Tasks;

namespace Elnono.Login.Utils;

class HardenedHttpResponse : IDisposable
{
	public HttpResponseMessage? Response { get; set; }
	public MemoryStream? Stream { get; set; }

	public bool IsSuccessStatusCode { get => Response?.IsSuccessStatusCode ?? false; }
	/// <summary>
	/// Converts the Stream of the response into an Object by Deserializing it to the Object
	/// </summary>
	/// <typeparam name="TObj"></typeparam>
	/// <param name="jsonOptions"></param>
	/// <returns></returns>
	public async Task<TObj?> GetJsonAsync<TObj>(JsonSerializerOptions? jsonOptions = null)
	{
		jsonOptions ??= new();
		Stream!.Position = 0;
		return await JsonSerializer.DeserializeAsync<TObj>(Stream, jsonOptions);
	}
	/// <summary>
	/// Converts the Stream of the response into an Object by Deserializing it to the Object
	/// </summary>
	/// <typeparam name="TObj"></typeparam>
	/// <param name="jsonOptions"></param>
	/// <returns></returns>
	public TObj? GetJson<TObj>(JsonSerializerOptions? jsonOptions = null)
	{
		jsonOptions ??= new();
		Stream!.Position = 0;
		return JsonSerializer.Deserialize<TObj?>(Stream, jsonOptions);
	}
	public Task<string> GetStringAsync()
	{
		Stream!.Position = 0;
		using var sr = new StreamReader(Stream, encoding: Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 8192, leaveOpen: true);
		return sr.ReadToEndAsync();
	}
	public string GetString()
	{
		Stream!.Position = 0;
		using var sr = new StreamReader(Stream, encoding: Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 8192, leaveOpen: true);
		return sr.ReadToEnd();
	}
	public void Dispose()
	{
		Response?.Dispose();
		Stream?.Dispose();
	}
}

static class HttpExtensions
{
	public static HttpClient GetCdnClient(int timeoutSeconds = 30)
	{
		var baseUrl = ObvitecAccountLogin.Ref.Urls.ImportUpdatedData;
		var httpClient = new HttpClient(new HttpClientHandler
		{
			MaxConnectionsPerServer = 10,
			MaxRequestContentBufferSize = 80 * 1024,
		});
		httpClient.BaseAddress = new(baseUrl);
		httpClient.Timeout = TimeSpan.FromSeconds(timeoutSeconds);
		httpClient.DefaultRequestHeaders.Add("User-Agent", "Elnono IUD");
		httpClient.DefaultRequestHeaders.Connection.Add("keep-alive");
		return httpClient;
	}
	/// <summary>
	/// Makes a clone of the HttpRequestMessage to retry multiple times.
	/// </summary>
	/// <param name="httpRequestMessage"></param>
	/// <returns></returns>
	public static async Task<HttpRequestMessage> Clone(this HttpRequestMessage httpRequestMessage)
	{
		var clone = new HttpRequestMessage(httpRequestMessage.Method, httpRequestMessage.RequestUri);
		// Clone content
		if (httpRequestMessage.Content != null)
		{
			var ms = new MemoryStream();
			await httpRequestMessage.Content.CopyToAsync(ms);
			ms.Position = 0;
			clone.Content = new StreamContent(ms);

			httpRequestMessage.Content.Headers?
				.ToList()
				.ForEach(header => clone.Content.Headers.Add(header.Key, header.Value));
		}

		// Clone version
		clone.Version = httpRequestMessage.Version;


		// Clone options
		httpRequestMessage.Options
			.ToList()
			.ForEach(prop => clone.Options.TryAdd(prop.Key, prop.Value));

		// Clone headers
		httpRequestMessage.Headers
			.ToList()
			.ForEach(header => clone.Headers.TryAddWithoutValidation(header.Key, header.Value));

		return clone;
	}
	/// <summary>
	/// Sends an HTTP request with hardened retry logic, stream copying, and error handling.
	/// Implements exponential backoff with jitter for transient failures.
	/// </summary>
	/// <param name="client">The HttpClient to use for the request</param>
	/// <param name="originalRequest">The template request message to send</param>
	/// <param name="maxRetries">Maximum number of retry attempts (default: 5)</param>
	/// <param name="cancellationToken">Optional cancellation token</param>
	/// <returns>HardenedHttpResponse containing the response and copied stream</returns>
	public static async Task<HardenedHttpResponse> SendHardenedAsync(this HttpClient client, HttpRequestMessage originalRequest, int maxRetries = 5, CancellationToken cancellationToken = default)
	{
		Exception? lastException = null;
		for (int attempt = 0; attempt <= maxRetries; attempt++)
		{
			bool shouldRetry = false;
			int delayMs = 0;
			HttpResponseMessage? response = null;
			HardenedHttpResponse? result = null;
			try
			{
				using var timeoutCts = new CancellationTokenSource(client.Timeout);
				using var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutCts.Token);

				var request = await originalRequest.Clone();

				// Send request
				response = await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linkedCts.Token);
				var copiedStream = await CopyStream(response, 8192, linkedCts);
				result = new HardenedHttpResponse
				{
					Response = response,
					Stream = copiedStream
				};
				response.EnsureSuccessStatusCode();
				return result;
			}
			// User-requested cancellation - rethrow immediately
			catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
			{
				throw;
			}
			catch (TaskCanceledException) when (cancellationToken.IsCancellationRequested)
			{
				throw;
			}
			// Timeout during operation - retryable
			catch (TaskCanceledException ex) when (!cancellationToken.IsCancellationRequested)
			{
				lastException = ex;

				if (attempt < maxRetries)
				{
					shouldRetry = true;
					// Exponential backoff with jitter: 1s, 2s, 4s, 8s, 16s...
					delayMs = (int)Math.Min(
						Math.Pow(2, attempt) * 1000 + Random.Shared.Next(0, 1000),
						30000 // Max 30 second delay
					);
				}
			}
			// Check for fatal errors first (no internet, DNS failure, etc)
			catch (Exception ex) when (IsFatalNetworkError(ex))
			{
				throw new InvalidOperationException($"Download failed after {attempt + 1} attempts", ex);
			}
			// Retryable network errors
			catch (Exception ex) when (IsRetryableException(ex) && attempt < maxRetries)
			{
				lastException = ex;
				shouldRetry = true;
				delayMs = (int)Math.Min(Math.Pow(2, attempt) * 1000 + Random.Shared.Next(0, 1000), 30000);
			}
			catch (HttpRequestException ex) when (!IsRetryableException(ex))
			{
				return result!;
			}
			catch (Exception ex)
			{
				if (result != null)
					return result;
				else
					throw new InvalidOperationException($"Download failed after {attempt + 1} attempts", ex);
			}
			finally
			{
				// Always dispose response before next attempt
				response?.Dispose();
			}
			// Delay before retry
			if (shouldRetry)
				await Task.Delay(delayMs, cancellationToken);
		}

		// All retries exhausted
		throw new InvalidOperationException($"Download failed after {maxRetries + 1} attempts", lastException);
	}
	/// <summary>
	/// Copies content from the HttpResponseMessage to memory.
	/// </summary>
	/// <param name="response"></param>
	/// <param name="bufferSize"></param>
	/// <param name="linkedCts"></param>
	/// <returns></returns>
	public static async Task<MemoryStream> CopyStream(HttpResponseMessage response, int bufferSize, CancellationTokenSource linkedCts)
	{
		var contentLength = response.Content.Headers.ContentLength ?? -1;
		var memoryStream = new MemoryStream(contentLength > 0 ? (int)contentLength : bufferSize);
		using (var contentStream = await response.Content.ReadAsStreamAsync())
		{
			await CopyStreamWithRetryAsync(contentStream, memoryStream, bufferSize, linkedCts.Token);
		}
		memoryStream.Position = 0;
		return memoryStream;
	}
	/// <summary>
	/// Sends a GET request with hardened retry logic and returns the response with its stream.
	/// </summary>
	/// <param name="client">The HttpClient to use</param>
	/// <param name="url">The URL to request</param>
	/// <param name="maxRetries">Maximum retry attempts</param>
	/// <param name="cancellationToken">Optional cancellation token</param>
	/// <returns>HardenedHttpResponse containing response and stream</returns>
	public static async Task<HardenedHttpResponse> GetHardenedAsync(
		this HttpClient client,
		string url,
		int maxRetries = 5,
		CancellationToken cancellationToken = default)
	{
		if (string.IsNullOrWhiteSpace(url))
			throw new ArgumentException("URL cannot be null or empty", nameof(url));

		var request = new HttpRequestMessage(HttpMethod.Get, url);
		return await client.SendHardenedAsync(request, maxRetries, cancellationToken);
	}
	/// <summary>
	/// Sends a GET request with hardened retry logic and returns the copied stream.
	/// Use this when you only need the stream and don't need response headers/status.
	/// </summary>
	/// <param name="client">The HttpClient to use</param>
	/// <param name="url">The URL to request</param>
	/// <param name="maxRetries">Maximum retry attempts</param>
	/// <param name="cancellationToken">Optional cancellation token</param>
	/// <returns>The copied stream (caller must dispose)</returns>
	public static async Task<Stream> GetStreamHardenedAsync(
		this HttpClient client,
		string url,
		int maxRetries = 5,
		CancellationToken cancellationToken = default)
	{
		if (string.IsNullOrWhiteSpace(url))
			throw new ArgumentException("URL cannot be null or empty", nameof(url));
		var request = new HttpRequestMessage(HttpMethod.Get, url);
		var res = await client.SendHardenedAsync(request, maxRetries, cancellationToken);
		return res.Stream!;
	}

	/// <summary>
	/// Sends a POST request with JSON content with hardened sending (retries, streams).
	/// </summary>
	/// <typeparam name="TObject"></typeparam>
	/// <param name="client"></param>
	/// <param name="url"></param>
	/// <param name="data"></param>
	/// <param name="maxRetries"></param>
	/// <param name="cancellationToken"></param>
	/// <param name="jsonOptions"></param>
	/// <returns></returns>
	public static async Task<HardenedHttpResponse> PostAsJsonAsync<TObject>(
		this HttpClient client,
		string url,
		TObject data,
		int maxRetries = 5,
		CancellationToken cancellationToken = default,
		JsonSerializerOptions? jsonOptions = null)
	{
		jsonOptions ??= new();
		var json = JsonSerializer.Serialize(data,jsonOptions);
		var content = new StringContent(json, Encoding.UTF8, "application/json");
		try
		{
			var request = new HttpRequestMessage(HttpMethod.Post, url)
			{
				Content = content
			};
			return await client.SendHardenedAsync(request, maxRetries, cancellationToken);
		}
		finally
		{
			content.Dispose();
		}
	}

	/// <summary>
	/// Copies streams with explicit exception capture and recovery attempts.
	/// </summary>
	private static async Task CopyStreamWithRetryAsync(
		Stream source,
		Stream destination,
		int bufferSize,
		CancellationToken cancellationToken)
	{
		int bytesRead = default;
		byte[] buffer = new byte[bufferSize];

		try
		{
			// Read in chunks rather than all at once
			while (true)
			{
				try
				{
					bytesRead = await source.ReadAsync(buffer.AsMemory(0, buffer.Length), cancellationToken);
				}
				catch (IOException ioEx)
				{
					// If reading fails mid-stream, log it; the broken stream gives nothing more,
					// so the caller retries with a fresh request
					LoginParameters.LogException(ioEx);
					throw;
				}
				if (bytesRead == 0)
				{
					// End of stream - success
					break;
				}

				// Write the chunk
				await destination.WriteAsync(buffer.AsMemory(0, bytesRead), cancellationToken);
			}
		}
		catch (Exception chunkEx)
		{
			LoginParameters.LogErrorMessage($"Unhandled exception during stream copy: {chunkEx.Message}.");
			LoginParameters.LogException(chunkEx);
			throw;
		}
	}
	/// <summary>
	/// Check if An Exception is a Fatal Network Error, 
	/// these are errors when there is definitely no internet connection.
	/// </summary>
	/// <param name="ex"></param>
	/// <returns></returns>
	static bool IsFatalNetworkError(Exception ex)
	{
		for(var err = ex; err != null; err = err.InnerException)
		{
			if (err is not SocketException sockEx)
				continue;
			return sockEx.SocketErrorCode switch
			{
				SocketError.NetworkDown => true,
				SocketError.NetworkUnreachable => true,
				_ => false,
			};
		}
		return false;
	}
	static bool IsRetryableException(Exception ex)
	{
		if (ex == null)
			return false;
		if(IsFatalNetworkError(ex))
			return false;
		if (ex is HttpRequestException httpEx)
		{
			if (httpEx.StatusCode != null)
            {
				// Don't retry these
				switch (httpEx.StatusCode)
				{
					case HttpStatusCode.Unauthorized:		// 401
					case HttpStatusCode.BadRequest:			// 400
					case HttpStatusCode.NotFound:			// 404
					case HttpStatusCode.InternalServerError:// 500
					case HttpStatusCode.Forbidden:			// 403
						return false;
					default:
						break;
				}
			}
			// Retry all other HTTP request exceptions
			// (includes no status code errors)
			return true;
		}
		// Network-related exceptions are retryable
		if (ex is TaskCanceledException ||
			ex is SocketException ||
			ex is IOException)
		{
			return true;
		}

		if(ex is InvalidOperationException stdEx)
		{
			string msg = stdEx.Message;
			// Retry on transient errors, not logic errors
			return msg.Contains("timeout");
		}
		return false;
	}
}
