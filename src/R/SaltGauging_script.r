# Salt gauging screen: discharge by salt dilution, Q = M / (k * integral of (EC - EC0) dt).
# Settings: SaltGaugingi.Renviron. Log: outputDir/SaltGauging.log

source("MELRARIO_Lib.r")
s <- read.settings("SaltGaugingi.Renviron", c("sep.data", "outputDir", "inputDir", "paramFile"))
write.log <- log.writer(file.path(s$outputDir, "SaltGauging.log"))

run.process(write.log, {
  parameters <- read.table.sep(file.path(s$inputDir, s$paramFile), s$sep.data)
  names(parameters)[1:3] <- c("File", "Mass", "Factor")
  results <- NULL
  pdf(file.path(s$outputDir, "SaltGauging.pdf"))
  for (i in seq_len(nrow(parameters))) {
    record.file <- file.path(s$inputDir, parameters$File[i])
    if (!file.exists(record.file)) stop("Record ", parameters$File[i], " not found in ", s$inputDir)
    record <- read.table.sep(record.file, s$sep.data)
    time <- suppressWarnings(as.numeric(record[[1]]))
    if (anyNA(time)) time <- as.numeric(as.date.time(record[[1]]))
    ec <- as.numeric(record[[2]])
    # The salt arrives where the conductivity first rises above its first reading by more than
    # 5 % of the pulse's height; the background is the mean of the readings before.
    arrival <- which(ec - ec[1] > 0.05 * (max(ec) - ec[1]))[1]
    background <- mean(ec[1:max(1, arrival - 1)])
    excess <- ec - background
    integral <- sum(diff(time) * (excess[-1] + excess[-length(excess)]) / 2)
    discharge <- parameters$Mass[i] / (parameters$Factor[i] * integral)
    results <- rbind(results, data.frame(File = parameters$File[i], Mass = parameters$Mass[i],
                                         Factor = parameters$Factor[i], Background = background,
                                         Integral = integral, Discharge = signif(discharge, 8)))
    plot(time - time[1], ec, type = "l", main = paste0(parameters$File[i], ": Q = ", signif(discharge, 4), " l/s"),
         xlab = "Time [s]", ylab = "Conductivity [uS/cm]")
    abline(h = background, lty = 2)
    write.log(parameters$File[i], ": background ", signif(background, 6), ", discharge ", signif(discharge, 6), " l/s")
  }
  dev.off()
  write.table(results, file.path(s$outputDir, "SaltGauging.csv"), sep = s$sep.data,
              row.names = FALSE, quote = FALSE)
})
