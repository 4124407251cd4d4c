/*
 * Sends a base64-encoded image to an HTTP recognition endpoint and returns the license plates it
 * reports. RecognizeLicensePlate runs three steps in order: strip any data-URI prefix and check
 * size and base64 validity, POST the string as JSON, then map the loosely typed JSON reply into
 * the response model. Failures inside validation, the HTTP call and parsing are rethrown as
 * StationException carrying a Response code, so callers see invalid image, too large, timeout,
 * unavailable or system error. One HttpClient with a 30-second timeout serves every call on an
 * instance until Dispose releases it.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Responses;
using EvvaVio.Exceptions;
using EvvaVio.LoggerConfig;
using EvvaVio.Utils;
using EvvaVio.CustomAttributes;
using Newtonsoft.Json;

namespace EvvaVio.Services
{
    [Service]
    public class LicensePlateRecognitionService
    {
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(LicensePlateRecognitionService));
        private readonly HttpClient _httpClient;
        private const string RecognitionApiUrl = "http://localhost:5000/license-plate-recognition/base64";

        public LicensePlateRecognitionService()
        {
            _httpClient = new HttpClient();
            // When this expires, the pending request surfaces as TaskCanceledException, which
            // CallRecognitionApi reports as a service timeout.
            _httpClient.Timeout = TimeSpan.FromSeconds(30);
        }

        /// <summary>
        /// Recognize license plate from base64 image using AI service
        /// </summary>
        public async Task<List<DetectedPlate>> RecognizeLicensePlate(LicensePlateRecognitionRequest request)
        {
            if (string.IsNullOrEmpty(request.ImageBase64))
            {
                throw new StationException(Response.LicensePlateInvalidImage);
            }

            // Validate and clean base64
            string cleanBase64 = ValidateAndCleanBase64(request.ImageBase64);

            // Call AI recognition service
            var recognitionResult = await CallRecognitionApi(cleanBase64);

            // Validate result
            if (!recognitionResult.Success || recognitionResult.Data.Count == 0)
            {
                // ParseApiResponse adds at most one plate, and only when the reply has a data
                // object, so an empty list means the service found no plate.
                throw new StationException(Response.LicensePlateNotFound);
            }

            return recognitionResult.Data;
        }

        /// <summary>
        /// Validate and clean base64 image
        /// </summary>
        private string ValidateAndCleanBase64(string base64)
        {
            try
            {
                // Remove data:image prefix if exists
                if (base64.Contains(","))
                {
                    // For input like "data:image/png;base64,AAAA", this keeps the segment after
                    // the first comma, "AAAA".
                    base64 = base64.Split(',')[1];
                }

                // Check size (10MB limit)
                if (base64.Length > 13_631_488) // ~10MB
                {
                    // A cheap length check on the encoded string, run before decoding, so an
                    // oversized string is never decoded.
                    throw new StationException(Response.LicensePlateImageTooLarge);
                }

                // Validate base64 format and decoded size (will throw exception if invalid)
                if (Convert.FromBase64String(base64).Length > 10_485_760)
                {
                    // Checks the exact decoded byte count, which can still exceed the limit after
                    // the encoded-length check passes.
                    throw new StationException(Response.LicensePlateImageTooLarge);
                }

                return base64;
            }
            catch (StationException)
            {
                // Rethrown unchanged so the too-large code is not replaced by the invalid-image
                // code below.
                throw;
            }
            catch
            {
                // Covers a FormatException from Convert.FromBase64String on malformed input, among
                // other failures.
                throw new StationException(Response.LicensePlateInvalidImage);
            }
        }

        /// <summary>
        /// Call AI recognition API
        /// </summary>
        private async Task<LicensePlateRecognitionResponse> CallRecognitionApi(string imageBase64)
        {
            try
            {
                var content = new StringContent(
                    JsonConvert.SerializeObject(new { image_base64 = imageBase64 }),
                    System.Text.Encoding.UTF8,
                    "application/json"
                );

                var response = await _httpClient.PostAsync(RecognitionApiUrl, content);
                // The body is read before the status check.
                var responseJson = await response.Content.ReadAsStringAsync();

                if (!response.IsSuccessStatusCode)
                {
                    throw new StationException(Response.LicensePlateServiceUnavailable);
                }

                // Parse response
                var apiResponse = JsonConvert.DeserializeObject<dynamic>(responseJson);

                // ParseApiResponse maps its own failures to SystemError, and the StationException
                // handler below rethrows them unchanged.
                return ParseApiResponse(apiResponse);
            }
            catch (StationException)
            {
                throw;
            }
            catch (TaskCanceledException)
            {
                throw new StationException(Response.LicensePlateServiceTimeout);
            }
            catch (HttpRequestException)
            {
                throw new StationException(Response.LicensePlateServiceUnavailable);
            }
            catch (OutOfMemoryException)
            {
                // Building the JSON or request body for a very large image can run out of memory,
                // which is reported as an oversized image.
                throw new StationException(Response.LicensePlateImageTooLarge);
            }
            catch
            {
                throw new StationException(Response.SystemError);
            }
        }

        /// <summary>
        /// Parse API response to proper model
        /// </summary>
        private LicensePlateRecognitionResponse ParseApiResponse(dynamic apiResponse)
        {
            try
            {
                // A missing success flag counts as failure and a missing message becomes "No
                // message".
                var result = new LicensePlateRecognitionResponse
                {
                    Success = apiResponse?.success ?? false,
                    Message = apiResponse?.message?.ToString() ?? "No message",
                    Data = new List<DetectedPlate>()
                };

                // Parse detected plate
                if (apiResponse?.data != null)
                {
                    // data is read as a single object, not an array, so at most one plate comes
                    // from each reply.
                    var item = apiResponse.data;

                    var plate = new DetectedPlate
                    {
                        Color = item?.color?.ToString() ?? "white",
                        Plate = item?.plate?.ToString() ?? "",
                        Bbox = new BoundingBox()
                    };

                    // The bbox array is read in the order X, Y, Width, Height; [12, 40, 180, 60]
                    // gives X=12, Y=40, Width=180, Height=60, a null element becomes 0, and fewer
                    // than four elements leave the box at its defaults.
                    if (item?.bbox != null && item.bbox.Count >= 4)
                    {
                        plate.Bbox.X = (int)(item.bbox[0] ?? 0);
                        plate.Bbox.Y = (int)(item.bbox[1] ?? 0);
                        plate.Bbox.Width = (int)(item.bbox[2] ?? 0);
                        plate.Bbox.Height = (int)(item.bbox[3] ?? 0);
                    }

                    result.Data.Add(plate);
                }

                return result;
            }
            catch
            {
                // Any conversion error from the dynamic JSON, such as a non-numeric bbox element,
                // ends here.
                throw new StationException(Response.SystemError);
            }
        }

        /// <summary>
        /// Dispose HTTP client
        /// </summary>
        public void Dispose()
        {
            _httpClient?.Dispose();
        }
    }
}
