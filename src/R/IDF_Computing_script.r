# IDF computing screen: intensity-duration-frequency tables from rainfall series.
# Settings: IDFi.Renviron. Log: outputDir/IDF_Computing.log

source("interface_RS_functions.r")
settings.file <- "IDFi.Renviron"
readRenviron(settings.file)
inputDir <- Sys.getenv("inputDir")
outputDir <- Sys.getenv("outputDir")
sep.data <- Sys.getenv("sep.data")
write.log <- log.writer(file.path(outputDir, "IDF_Computing.log"))

run.process(write.log, {
  durations <- as.numeric(read.expression(settings.file, "Duration"))
  durations <- durations[durations > 0]
  periods <- as.numeric(read.expression(settings.file, "ReturnPeriod"))
  periods <- periods[periods > 0]
  if (length(durations) == 0 || length(periods) == 0) stop("No duration or no return period chosen")
  files <- list.files(inputDir, pattern = "\\.csv$", full.names = TRUE, ignore.case = TRUE)
  if (length(files) == 0) stop("No rainfall series (.csv) in ", inputDir)
  pdf(file.path(outputDir, "IDF_Curves.pdf"))
  for (file in files) {
    station <- tools::file_path_sans_ext(basename(file))
    data <- read.table(file, header = TRUE, sep = sep.data, na.strings = c("NA", ""), stringsAsFactors = FALSE)
    dates <- as.POSIXct(data[[1]], tz = "UTC", tryFormats = c("%Y-%m-%d %H:%M:%S", "%Y-%m-%d %H:%M", "%Y-%m-%d"))
    rain <- as.numeric(data[[2]])[order(dates)]
    dates <- sort(dates)
    year <- format(dates, "%Y")
    if (length(unique(year)) < 2) stop("Rainfall series ", basename(file), " has fewer than two years of data")
    step <- median(as.numeric(diff(dates), units = "hours"))
    # A duration shorter than the time step cannot be computed from the series.
    short <- durations < step
    if (any(short)) write.log(station, ": durations shorter than the time step (", step, " h) left out: ",
                              paste(durations[short], collapse = ", "), " h")
    if (all(short)) next
    station.durations <- durations[!short]
    intensities <- data.frame(Duration = station.durations)
    for (T in periods) intensities[[paste0("T", T)]] <- NA
    for (i in seq_along(station.durations)) {
      # Rolling sum over the duration, its maximum in each year, a Gumbel fit (moments).
      window <- max(1, round(station.durations[i] / step))
      depth <- as.numeric(stats::filter(rain, rep(1, window), sides = 1))
      maxima <- tapply(depth, year, max, na.rm = TRUE)
      maxima <- maxima[is.finite(maxima)]
      alpha <- sqrt(6) * sd(maxima) / pi
      u <- mean(maxima) - 0.5772157 * alpha
      quantile <- u - alpha * log(-log(1 - 1 / periods))
      intensities[i, -1] <- signif(quantile / station.durations[i], 8)
      write.log(station, ": ", station.durations[i], " h, Gumbel u = ", signif(u, 6), ", alpha = ", signif(alpha, 6))
    }
    write.table(intensities, file.path(outputDir, paste0(station, "_IDF.csv")), sep = sep.data,
                row.names = FALSE, quote = FALSE)
    matplot(station.durations, intensities[-1], type = "b", pch = 19, lty = 1, log = "xy", main = station,
            xlab = "Duration [h]", ylab = "Intensity [mm/h]", col = seq_along(periods))
    legend("topright", paste("T =", periods, "years"), lty = 1, col = seq_along(periods))
  }
  dev.off()
})
